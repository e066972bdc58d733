' Stand-in for PrinterQueueWatch.PrinterMonitorComponent, a printer queue monitor that no registry
' serves. After AddPrinter it watches Win32_PrintJob creation, modification and deletion through
' WMI and raises PrinterInformationChanged when a job of that printer is added, changed or removed.
Namespace PrinterQueueWatch

    Public Class PrinterMonitorComponent

        Public Delegate Sub PrinterEventHandler(ByVal sender As Object, ByVal e As EventArgs)

        Public Event PrinterInformationChanged As PrinterEventHandler

        Public Sub AddPrinter(ByVal sDeviceName As String)
            Dim oWatcher As New ManagementEventWatcher(New WqlEventQuery("SELECT * FROM __InstanceOperationEvent WITHIN 1 WHERE TargetInstance ISA 'Win32_PrintJob'"))
            AddHandler oWatcher.EventArrived,
                Sub(sender As Object, e As EventArrivedEventArgs)
                    ' A job's Name is the printer name and the job id separated by a comma.
                    Dim oJob As ManagementBaseObject = e.NewEvent("TargetInstance")
                    If String.Compare(oJob("Name").ToString().Split(","c)(0), sDeviceName, True) = 0 Then
                        RaiseEvent PrinterInformationChanged(Me, EventArgs.Empty)
                    End If
                End Sub
            oWatcher.Start()
        End Sub

    End Class

End Namespace
