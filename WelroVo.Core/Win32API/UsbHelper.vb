' Watches WMI for USB hub arrivals and removals and reports them through two shared events
' carrying the device id, a serial cut from that id, and a drive letter. Connect starts a
' BackgroundWorker whose DoWork only creates and starts two event watchers and then returns; the
' insert and remove handlers run as WMI delivers events. On insertion the drive letter is found by
' walking the disk drive, partition and logical disk associations, retrying while no letter exists
' yet. Because the events are Shared, subscribers attach to the class rather than to an instance.
Imports System.Management

Namespace Win32API
Public Module UsbHelper

    Public Class UsbDeviceHook
        ''' <summary>
        ''' Each call builds a new worker and so a new pair of watchers, so calling Connect twice
        ''' delivers every event twice; exceptions during setup are discarded.
        ''' </summary>
        Public Shared Sub Connect()
            Try
                Dim usbState As New usbState()
                Dim bgwDriveDetector As New System.ComponentModel.BackgroundWorker()
                AddHandler bgwDriveDetector.DoWork, AddressOf usbState.bgwDriveDetector_DoWork
                bgwDriveDetector.RunWorkerAsync()
                bgwDriveDetector.WorkerReportsProgress = True
                bgwDriveDetector.WorkerSupportsCancellation = True
            Catch ex As Exception
            End Try
        End Sub
    End Class


    Public Class usbState

        Private Sub DeviceInsertedEvent(sender As Object, e As EventArrivedEventArgs)

            ' TargetInstance is the Win32_USBHub instance the creation event refers to; each of
            ' its properties is echoed to the console before the id is read.
            Dim targetInstance As ManagementBaseObject = DirectCast(
                        e.NewEvent("TargetInstance"), ManagementBaseObject)
            Dim property_ As System.Management.PropertyData
            For Each property_ In targetInstance.Properties
                Console.WriteLine((property_.Name & " = " & property_.Value))
            Next
            Dim deviceId = targetInstance.Properties("DeviceId").Value

            ' The serial is the text after the last backslash: USB\VID_1234&PID_5678\ABC123 gives
            ' \ABC123 from Substring and ABC123 after Replace; an id with no backslash makes
            ' Substring throw.
            Dim serialNum = deviceId.ToString.Substring(deviceId.ToString.LastIndexOf("\")).Replace("\", "")
            ' The letter comes from the first USB disk the WMI walk returns, not from one matched
            ' to deviceId.
            Dim driverLetter = GetUsbDriverLetter()
            If Not String.IsNullOrEmpty(driverLetter) Then
                RaiseEvent UsbDeviceConnected(deviceId.ToString, serialNum, driverLetter)
            Else
                ' A drive letter may not exist yet when the hub event arrives. The lookup is
                ' retried up to six more times, half a second apart. If all attempts fail, no
                ' event is raised.
                For i = 0 To 5
                    Threading.Thread.Sleep(500)

                    driverLetter = GetUsbDriverLetter()
                    If Not String.IsNullOrEmpty(driverLetter) Then
                        RaiseEvent UsbDeviceConnected(deviceId.ToString, serialNum, driverLetter)
                        Exit For
                    End If

                Next
            End If

        End Sub

        ''' <summary>
        ''' No return type is declared, so it returns Object: the Name of the first logical disk
        ''' reached, such as E:, or Nothing when no USB disk has a mounted partition, which
        ''' String.IsNullOrEmpty treats as empty.
        ''' </summary>
        Private Function GetUsbDriverLetter()

            Dim driverLetter As String
            ' Each level is an ASSOCIATORS OF query keyed by the previous level's DeviceID, and
            ' every enumerator sits in a Using block so it is disposed even on the early Return.
            Using data1 = New ManagementObjectSearcher(
                       "select * from Win32_DiskDrive where InterfaceType='USB'").Get().GetEnumerator()

                While data1.MoveNext()
                    Dim drive As ManagementObject = DirectCast(data1.Current, ManagementObject)
                    Using data2 =
                            New ManagementObjectSearcher(
                            "ASSOCIATORS OF {Win32_DiskDrive.DeviceID='" & drive("DeviceID").ToString() & "'} WHERE AssocClass = Win32_DiskDriveToDiskPartition").Get().GetEnumerator()

                        While data2.MoveNext()
                            Dim partition As ManagementObject = DirectCast(data2.Current, ManagementObject)
                            Using data3 =
                            New ManagementObjectSearcher(
                            "ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" & partition("DeviceID").ToString() & "'} WHERE AssocClass = Win32_LogicalDiskToPartition").Get().GetEnumerator()

                                While data3.MoveNext()
                                    Dim disk As ManagementObject = DirectCast(data3.Current, ManagementObject)
                                    driverLetter = disk("Name").ToString()
                                    Return driverLetter
                                End While
                            End Using
                        End While
                    End Using
                End While
            End Using


        End Function

        ''' <summary>
        ''' Runs the same three-level walk as GetUsbDriverLetter but returns True at the first
        ''' logical disk found; being Shared, it needs no usbState instance.
        ''' </summary>
        Public Shared Function IsUsbAvailable(path As String) As Boolean

            Using data1 = New ManagementObjectSearcher(
                       "select * from Win32_DiskDrive where InterfaceType='USB'").Get().GetEnumerator()

                While data1.MoveNext()
                    Dim drive As ManagementObject = DirectCast(data1.Current, ManagementObject)
                    Using data2 =
                            New ManagementObjectSearcher(
                            "ASSOCIATORS OF {Win32_DiskDrive.DeviceID='" & drive("DeviceID").ToString() & "'} WHERE AssocClass = Win32_DiskDriveToDiskPartition").Get().GetEnumerator()

                        While data2.MoveNext()
                            Dim partition As ManagementObject = DirectCast(data2.Current, ManagementObject)
                            Using data3 =
                            New ManagementObjectSearcher(
                            "ASSOCIATORS OF {Win32_DiskPartition.DeviceID='" & partition("DeviceID").ToString() & "'} WHERE AssocClass = Win32_LogicalDiskToPartition").Get().GetEnumerator()

                                While data3.MoveNext()
                                    Dim disk As ManagementObject = DirectCast(data3.Current, ManagementObject)
                                    Return True
                                End While
                            End Using
                        End While
                    End Using
                End While
            End Using

            Return False


        End Function

        Private Sub DeviceRemovedEvent(sender As Object, e As EventArrivedEventArgs)

            Dim targetInstance As ManagementBaseObject = DirectCast(
                        e.NewEvent("TargetInstance"), ManagementBaseObject)
            Dim property_ As System.Management.PropertyData
            For Each property_ In targetInstance.Properties
                Console.WriteLine((property_.Name & " = " & property_.Value))
            Next
            Dim deviceId = targetInstance.Properties("DeviceId").Value

            ' Same serial extraction as on insertion; the drive letter argument is always empty
            ' because no lookup is made on removal.
            Dim serialNum = deviceId.ToString.Substring(deviceId.ToString.LastIndexOf("\")).Replace("\", "")

            RaiseEvent UsbDeviceDisconnected(deviceId.ToString, serialNum, "")

        End Sub

        ''' <summary>
        ''' WITHIN 2 asks WMI to poll for hub changes every two seconds, so an event can arrive up
        ''' to that long after the device changes.
        ''' </summary>
        Public Sub bgwDriveDetector_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

            ' Check for new USB devices
            Dim bgwDriveDetectorQuery1 = New WqlEventQuery("SELECT * FROM __InstanceCreationEvent WITHIN 2 WHERE TargetInstance ISA 'Win32_USBHub'")
            Dim bgwDriveDetectorWatcher1 = New ManagementEventWatcher(bgwDriveDetectorQuery1)
            AddHandler bgwDriveDetectorWatcher1.EventArrived, AddressOf DeviceInsertedEvent
            bgwDriveDetectorWatcher1.Start()

            ' Check for disconnected USB devices
            Dim bgwDriveDetectorQuery2 = New WqlEventQuery("SELECT * FROM __InstanceDeletionEvent WITHIN 2 WHERE TargetInstance ISA 'Win32_USBHub'")
            Dim bgwDriveDetectorWatcher2 = New ManagementEventWatcher(bgwDriveDetectorQuery2)
            AddHandler bgwDriveDetectorWatcher2.EventArrived, AddressOf DeviceRemovedEvent
            bgwDriveDetectorWatcher2.Start()

        End Sub
        ''' <summary>
        ''' Shared events are raised from any usbState instance and reach every handler attached
        ''' with AddHandler usbState.UsbDeviceConnected.
        ''' </summary>
        Public Shared Event UsbDeviceConnected(deviceId As String, serialNum As String, driveLetter As String)
        Public Shared Event UsbDeviceDisconnected(deviceId As String, serialNum As String, driveLetter As String)

    End Class
End Module
End Namespace
