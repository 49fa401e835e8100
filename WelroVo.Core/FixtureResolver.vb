' Chooses the card implementation: the virtual flag selects the simulator classes, and otherwise a
' new ESDCFixture serves as both the fixture and the reader.
Imports CommonAPI
Imports System.Management
Imports PCSC
Imports PCSC.Iso7816

Public Class FixtureResolver
    Public Shared Function GetFixture(IsVirtual As Boolean) As ISDCFixture
        If IsVirtual Then
            Return New VirtualSmartCard.IsoCard()
        Else
            Return New ESDCFixture()
        End If
    End Function
    Public Shared Function GetReader(IsVirtual As Boolean) As ISDCReader
        If IsVirtual Then
            Return VirtualSmartCard.RclIsoSimulator.IsoReader.GetInstance()
        Else
            Return New ESDCFixture()
        End If
    End Function
End Class
