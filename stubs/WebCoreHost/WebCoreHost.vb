' Stand-in for the product's self-hosted web service program WebCoreHost.exe: it listens where
' its WebCoreHost.exe.config says and serves the invoice records it keeps in
' Invoices\JaltavelData.db (a JSON list of records with a fileName and a status), from the folder
' it runs in:
'   GET  /api/v3/db                               the records
'   POST /api/v3/db/update?fileName=...&status=N  sets one record's status: {"status":"ok"}
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

' Only framework assemblies are used: started from a path written with backslashes, Mono would
' not find a library beside the program.
Module WebCoreHost
    ReadOnly Database As String = Path.Combine("Invoices", "JaltavelData.db")

    Sub Main()
        Dim json As New JavaScriptSerializer
        Dim listener As New HttpListener
        listener.Prefixes.Add(ConfigurationManager.AppSettings("url"))
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim records = If(File.Exists(Database), json.Deserialize(Of List(Of Dictionary(Of String, Object)))(File.ReadAllText(Database)), New List(Of Dictionary(Of String, Object)))
            Dim reply As Object
            Select Case context.Request.Url.AbsolutePath
                Case "/api/v3/db"
                    reply = records
                Case "/api/v3/db/update"
                    Dim record = records.FirstOrDefault(Function(r) CStr(r("fileName")) = context.Request.QueryString("fileName"))
                    If record Is Nothing Then
                        reply = New With {.status = "not found"}
                    Else
                        record("status") = CInt(context.Request.QueryString("status"))
                        File.WriteAllText(Database, json.Serialize(records))
                        reply = New With {.status = "ok"}
                    End If
                Case Else
                    context.Response.StatusCode = 404
                    reply = New With {.status = "not found"}
            End Select
            Dim body = Text.Encoding.UTF8.GetBytes(json.Serialize(reply))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
