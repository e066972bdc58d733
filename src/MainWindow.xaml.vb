' Tracks the current user's print jobs on the installed printers and records each one against a
' case in the database. The constructor fills the printer list, builds the job list from WMI
' Win32_PrintJob queries, hooks a PrinterQueueWatch monitor to each printer so queue changes
' rebuild that list, and loads the handler's most recent case. Each job travels through the UI as
' one NullChar-joined record, which selection splits into the detail fields before a
' DispatcherTimer starts polling the printed page count and gating OK and Cancel. OK or Cancel
' stores the job as Printed or Cancelled; OK then hides the window, Cancel closes it.
Imports KeyhouseData

Imports System.Threading

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Data.OleDb

Imports PrinterQueueWatch

Imports System.Management
Imports System.Net
Imports System.Data
Imports System.Xml
Public Class MainWindow

    ''hold handler sent by the calling program
    Public _sHandler As String = String.Empty
    Dim hostname As String = String.Empty
    Dim ip As New IPHostEntry
    ''' <summary>
    ''' Database object shared by the insert, job check and recent-case calls; the matter lookup
    ''' opens its own KHData and closes it afterwards.
    ''' </summary>
    Dim oKhData = New KHData
    ''' <summary>
    ''' At most one running timer: InvokeTimerToUpdatePageCount reuses it while enabled and replaces
    ''' it only after it has stopped.
    ''' </summary>
    Private timer As DispatcherTimer
    Public Sub New(ByVal LoggedHandler As String)
        ' hold the handler sent by the calling program

        ' This call is required by the designer.
        InitializeComponent()

        ' The handler must be set before GetCurrentCase runs, since it is that procedure's only
        ' parameter; the text box copy below is what AddPrintJobDetails saves as @HANDLER.
        _sHandler = LoggedHandler

        txtLoggedInHandler.Text = _sHandler
        ' The printer list has to be filled first, because the job list and the monitors both
        ' iterate lstPrinterList and would find nothing before it.
        GetPrinterList()
        GetPrintJobList()
        AssignChangeFlagEvent()
        ' get the current hostName
        hostname = Dns.GetHostName
        ' get the host ip address object
        ip = Dns.GetHostEntry(hostname)
        ' The host's first IPv4 address, or empty when it has none.
        txtSystemIP.Text = If(ip.AddressList.FirstOrDefault(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork)?.ToString(), String.Empty)
        ''get recent case from the database 
        GetCurrentCase()
    End Sub
   

    ''' <summary>
    ''' One monitor per listed printer, each routing PrinterInformationChanged to AddedPrinterJob,
    ''' so any queue change on that printer triggers a full rebuild of the job list.
    ''' </summary>
    Private Sub AssignChangeFlagEvent()
        For Each printer As String In lstPrinterList.Items
            Dim printerMonitor As New PrinterMonitorComponent()
            printerMonitor.AddPrinter(printer)
            AddHandler printerMonitor.PrinterInformationChanged, New PrinterMonitorComponent.PrinterEventHandler(AddressOf AddedPrinterJob)
        Next
    End Sub

    Private Sub AddedPrinterJob(ByVal sender As Object, ByVal e As EventArgs)
        ' The event may arrive on a thread other than the UI thread, and WPF controls may only be
        ' touched by their owning thread, so the rebuild is run synchronously through the
        ' Dispatcher.
        Dispatcher.Invoke(Sub() GetPrintJobList())
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' The job is recorded before the window closes; with no job selected AddPrintJobDetails
        ' records nothing.
        AddPrintJobDetails("Cancelled")
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        AddPrintJobDetails("Printed")
        ''set Case fields to empty
        txtCase.Text = String.Empty
        lblCase.Text = String.Empty
        lblMatterDescription.Text = String.Empty
        lblCase.Visibility = Windows.Visibility.Collapsed
        lblMatterDescription.Visibility = Windows.Visibility.Collapsed
        ' Hidden rather than closed, so the window stays available for the next job; the case
        ' fields are blanked so that job starts without a case.
        Me.Visibility = Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Returns the current user's jobs on one printer as NullChar-joined records. Backslashes and
    ''' single quotes in the user name are escaped because both are special inside a WQL string
    ''' literal. On any WMI or property error the message is shown and the records gathered so far
    ''' are returned, possibly none.
    ''' </summary>
    Public Function GetPrintJobsCollection(printerName As String) As ArrayList
        Dim objReturn As New ArrayList
        Try
            Dim query As String = String.Format("SELECT * FROM Win32_PrintJob Where owner like '{0}'", System.Environment.UserName.Replace("\", "\\").Replace("'", "\'"))
            Dim searcher As New ManagementObjectSearcher(query)
            Dim pQueue As ManagementObjectCollection = searcher.Get()

            For Each printjob As ManagementObject In pQueue
                ' Each record is Name, Document, TotalPages, owner and Status joined by NullChar,
                ' which no Windows string holds, so a comma in a document name stays in its field.
                ' Name's comma between the printer and the job id becomes NullChar too, so a split
                ' gives 0 printer, 1 job id, 2 document, 3 pages, 4 owner, 5 status.
                Dim jobRecord As String = printjob.Properties("Name").Value.ToString().Replace(",", ControlChars.NullChar) + ControlChars.NullChar + printjob.Properties("Document").Value.ToString() + ControlChars.NullChar + printjob.Properties("TotalPages").Value.ToString() + ControlChars.NullChar + printjob.Properties("owner").Value.ToString() + ControlChars.NullChar + printjob.Properties("Status").Value.ToString()
                Dim separator = New Char() {ControlChars.NullChar}
                Dim fields = jobRecord.Split(separator)
                Dim name As String = fields(0)
                ' Only the printer part of Name is compared, case-insensitively, since the query
                ' returns the user's jobs on all printers; e.g. a Name of "Office,7" gives field 0
                ' "Office", which matches printerName "office".
                If String.Compare(name, printerName, True) = 0 Then
                    objReturn.Add(jobRecord)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' Reads PagesPrinted for one of the current user's jobs. The result stays 0 when no job
    ''' matches, which includes a job that has left the queue, and after an error; with several
    ''' matches the last one wins.
    ''' </summary>
    Public Function GetJobPagesPrintedById(JobId As Integer) As Integer
        Dim objReturn As Integer = 0
        Try
            Dim query As String = String.Format("SELECT * FROM Win32_PrintJob Where JobId={1} and owner like '{0}'", System.Environment.UserName.Replace("\", "\\").Replace("'", "\'"), JobId)
            Using searcher As New ManagementObjectSearcher(query), pQueue As ManagementObjectCollection = searcher.Get()
                For Each printjob As ManagementObject In pQueue
                    objReturn = printjob.Properties("PagesPrinted").Value.ToString()
                Next
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return objReturn
    End Function
    ''Sub to get list of all the current jobs on the system
    Public Sub GetPrintJobList()
        ' Rebuilds the job list from scratch. The count before clearing is kept so that a rebuild
        ' with more jobs selects the last entry, e.g. 2 jobs before and 3 after selects index 2,
        ' and that selection starts the page-count timer through SelectionChanged.
        Dim newCount As Integer = 0
        Dim oldCount As Integer = 0
        oldCount = lstJobList.Items.Count
        ' Any SelectionChanged raised while clearing has no selected item, which the handler
        ' skips.
        lstJobList.UnselectAll()
        lstJobList.Items.Clear()
        Try
            For Each printer As String In lstPrinterList.Items
                Dim printerJobs As ArrayList = GetPrintJobsCollection(printer)
                If printerJobs.Count > 0 Then
                    For Each strJob As String In printerJobs
                        Dim item As New Item()
                        ' The list shows field 2, the document name, while the full record stays
                        ' in strValue for the detail fields.
                        item.strText = strJob.Split(New Char() {ControlChars.NullChar})(2)
                        item.strValue = strJob
                        lstJobList.Items.Add(item)
                    Next
                    lstJobList.Items.Refresh()
                End If
            Next
            newCount = lstJobList.Items.Count
            ' A rebuild with the same or fewer jobs leaves nothing selected, since the list was
            ' cleared above.
            If newCount > oldCount Then
                If lstJobList.Items.Count > 0 Then lstJobList.SelectedIndex = lstJobList.Items.Count - 1
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds each installed printer's name; these strings are what the monitors, job queries and
    ''' printer comparisons use.
    ''' </summary>
    Public Sub GetPrinterList()
        '' Add all available printers to the printer listBox
        For Each FoundPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters

            lstPrinterList.Items.Add(FoundPrinter)

        Next


    End Sub
    ''' <summary>
    ''' Searches all users' jobs, splits Name at its comma into printer and numeric id, and calls
    ''' the WMI Pause method on the first match. Returns False when nothing matches; errors are not
    ''' caught here and reach the caller.
    ''' </summary>
    Public Shared Function PausePrintJob(ByVal printerName As String, ByVal printJobID As Integer) As Boolean
        Dim result As Boolean = False


        Dim query As String = "SELECT * FROM Win32_PrintJob"
        Dim searcher As New ManagementObjectSearcher(query)
        Dim pQueue As ManagementObjectCollection = searcher.Get()

        For Each printjob As ManagementObject In pQueue
            Dim jobName As String = printjob.Properties("Name").Value.ToString()
            Dim separator = New Char() {","c}
            Dim nameParts = jobName.Split(separator)
            Dim name As String = nameParts(0)
            Dim id As Integer = Convert.ToInt32(nameParts(1))
            Dim docName As String = printjob.Properties("Document").Value.ToString()
            If String.Compare(name, printerName, True) = 0 AndAlso id = printJobID Then
                printjob.InvokeMethod("Pause", Nothing)
                result = True
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same matching as PausePrintJob, but removes the job from the queue with
    ''' ManagementObject.Delete.
    ''' </summary>
    Public Shared Function CancelPrintJob(ByVal printerName As String, ByVal printJobID As Integer) As Boolean
        Dim result As Boolean = False

        Dim query As String = "SELECT * FROM Win32_PrintJob"
        Dim searcher As New ManagementObjectSearcher(query)
        Dim pQueue As ManagementObjectCollection = searcher.Get()

        For Each printjob As ManagementObject In pQueue
            Dim jobName As String = printjob.Properties("Name").Value.ToString()
            Dim separator = New Char() {","c}
            Dim nameParts = jobName.Split(separator)
            Dim name As String = nameParts(0)
            Dim id As Integer = Convert.ToInt32(nameParts(1))
            Dim docName As String = printjob.Properties("Document").Value.ToString()
            If String.Compare(name, printerName, True) = 0 AndAlso id = printJobID Then
                printjob.Delete()
                result = True
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same matching as PausePrintJob, calling the WMI Resume method instead.
    ''' </summary>
    Public Shared Function ResumePrintJob(ByVal printerName As String, ByVal printJobID As Integer) As Boolean
        Dim result As Boolean = False


        Dim query As String = "SELECT * FROM Win32_PrintJob"
        Dim searcher As New ManagementObjectSearcher(query)
        Dim pQueue As ManagementObjectCollection = searcher.Get()

        For Each printjob As ManagementObject In pQueue
            Dim jobName As String = printjob.Properties("Name").Value.ToString()
            Dim separator = New Char() {","c}
            Dim nameParts = jobName.Split(separator)
            Dim name As String = nameParts(0)
            Dim id As Integer = Convert.ToInt32(nameParts(1))
            Dim docName As String = printjob.Properties("Document").Value.ToString()
            If String.Compare(name, printerName, True) = 0 AndAlso id = printJobID Then
                printjob.InvokeMethod("Resume", Nothing)
                result = True
                Exit For
            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' Opens the matter search owned by this window with a single default Select choice and the
    ''' logged-in handler. When the call leaves oMatt set, its code, name and description replace
    ''' the current case; when it stays Nothing the case is left as it was.
    ''' </summary>
    Private Sub btnMatterLookup_Click(sender As Object, e As RoutedEventArgs)
        lblErrorMsg.Content += ""

        Dim AllWindowsClosed As Boolean
        Dim ddlItems As New List(Of KHWPFMatSearch.MatterSearchChoice)
        Dim DefaultItem As New KHWPFMatSearch.MatterSearchChoice

        'Set the default item
        DefaultItem.ButtonOption = "Select"
        DefaultItem.DefaultOption = True
        ddlItems.Add(DefaultItem)

        Dim oLookupData As New KeyhouseData.KHData()

        Dim matSearch As New KHWPFMatSearch.MatSearch
        'Assign the app connection for database call
        matSearch.oConn = oLookupData

        Dim oMatt As KHWPFMatSearch.MatterListEntry = Nothing
        Dim xmlSearchResults As XmlDocument = Nothing

        matSearch.AdvancedMatterSearchForFramework(Window.GetWindow(Me), IntPtr.Zero, _sHandler, "", AllWindowsClosed, ddlItems, oMatt, False, False, False, "", xmlSearchResults)

        oLookupData.CloseConnection()

        If (oMatt IsNot Nothing) Then
            txtCase.Text = oMatt.Matter
            lblCase.Visibility = Windows.Visibility.Visible
            lblMatterDescription.Visibility = Windows.Visibility.Visible
            lblCase.Text = oMatt.Name
            lblMatterDescription.Text = oMatt.Description
        End If


    End Sub

    ''' <summary>
    ''' Fills the detail boxes from the selected record's fields, then starts page-count polling for
    ''' that job.
    ''' </summary>
    Private Sub lstJobList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If lstJobList.SelectedItem IsNot Nothing Then
                txtDeviceName.Text = CType(lstJobList.SelectedItem, Item).strValue.Split(New Char() {ControlChars.NullChar})(0)
                txtJobID.Text = CType(lstJobList.SelectedItem, Item).strValue.Split(New Char() {ControlChars.NullChar})(1)
                txtFileName.Text = CType(lstJobList.SelectedItem, Item).strValue.Split(New Char() {ControlChars.NullChar})(2)
                txtNoOfPages.Text = CType(lstJobList.SelectedItem, Item).strValue.Split(New Char() {ControlChars.NullChar})(3)
                txtLoggedInUser.Text = CType(lstJobList.SelectedItem, Item).strValue.Split(New Char() {ControlChars.NullChar})(4)
                txtLoggedInHandler.Text = _sHandler
                lblErrorMsg.Content = CType(lstJobList.SelectedItem, Item).strValue.Split(New Char() {ControlChars.NullChar})(5)
                ' The status is kept so each tick shows it with the current page count.
                lblErrorMsg.Tag = lblErrorMsg.Content
                InvokeTimerToUpdatePageCount()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A running timer is left alone; because each tick rereads txtJobID and txtNoOfPages it
    ''' follows a newly selected job. The 10 ms interval means one WMI query per tick.
    ''' </summary>
    Public Sub InvokeTimerToUpdatePageCount()
        ''Code to Invoke Timer 
        If timer IsNot Nothing AndAlso timer.IsEnabled Then
        Else
            timer = New DispatcherTimer()
            timer.Interval = TimeSpan.FromMilliseconds(10)
            AddHandler timer.Tick, AddressOf timer_Tick
            timer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Shows the saved status followed by the printed count. When fewer pages are printed than the
    ''' recorded total, OK and Cancel are enabled and polling stops; otherwise the total is raised
    ''' to the printed count and both stay disabled. Example: total 0 and 0 printed keeps polling; 3
    ''' printed sets the total to 3; once the job leaves the queue the query returns 0, 0 &lt; 3
    ''' holds, and the buttons come back.
    ''' </summary>
    Private Sub timer_Tick(sender As Object, e As EventArgs)
        Dim pages As Integer = GetJobPagesPrintedById(CInt(txtJobID.Text))
        lblErrorMsg.Content = lblErrorMsg.Tag & pages.ToString()
        If (pages < Integer.Parse(txtNoOfPages.Text)) Then
            btnOk.IsEnabled = True
            btnCancel.IsEnabled = True
            timer.Stop()
        Else
            txtNoOfPages.Text = pages
            btnOk.IsEnabled = False
            btnCancel.IsEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' Blanks the case code and job fields; the case labels, handler and IP keep their values.
    ''' </summary>
    Private Sub ClearFields()
        txtCase.Text = String.Empty
        txtDeviceName.Text = String.Empty
        txtFileName.Text = String.Empty
        txtLoggedInUser.Text = String.Empty
        txtJobID.Text = String.Empty
        txtNoOfPages.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Saves the selected job through ky_NETCONInsertPrintJobDetails with the given status. Every
    ''' value is read from the text boxes, so the row holds what they show when OK or Cancel is
    ''' pressed, including a page count the timer may have raised.
    ''' </summary>
    Private Sub AddPrintJobDetails(ByVal Status As String)
        ' With no job selected there is nothing to record, and the page count below would not parse.
        If txtNoOfPages.Text = String.Empty Then Exit Sub
        ' oParams(9) gives ten slots, indexes 0 to 9. OleDb binds parameters by position rather
        ' than by name, so this order has to match the procedure's parameter list.
        Dim oParams(9) As OleDb.OleDbParameter
        oParams(0) = New OleDb.OleDbParameter("@CASECODE", txtCase.Text.Trim)
        oParams(1) = New OleDb.OleDbParameter("@HANDLER", txtLoggedInHandler.Text.Trim)
        oParams(2) = New OleDb.OleDbParameter("@JOBID", txtJobID.Text.Trim)
        oParams(3) = New OleDb.OleDbParameter("@FILENAME", txtFileName.Text.Trim)
        oParams(4) = New OleDb.OleDbParameter("@DEVICENAME", txtDeviceName.Text.Trim)
        oParams(5) = New OleDb.OleDbParameter("@NOOFPAGES", Convert.ToInt32(txtNoOfPages.Text))
        oParams(6) = New OleDb.OleDbParameter("@LOGGEDINUSER", txtLoggedInUser.Text.Trim)
        oParams(7) = New OleDb.OleDbParameter("@FUNCTION", "Insert")
        oParams(8) = New OleDb.OleDbParameter("@STATUS", Status)
        oParams(9) = New OleDb.OleDbParameter("@SYSTEMIP", txtSystemIP.Text.Trim())
        oKhData.ExecuteNonQuery("ky_NETCONInsertPrintJobDetails", oParams)
    End Sub

    ''' <summary>
    ''' Returns True when ky_NETFetchCaseForPrintJob gives back any rows for the job. The job name
    ''' is device name and job id joined with no separator, e.g. "Office" and "12" give "Office12".
    ''' </summary>
    Private Function Checkjobdetails() As Boolean
        Dim JobName As String = String.Empty
        Dim oDt As New DataTable
        JobName = txtDeviceName.Text.Trim() + txtJobID.Text.Trim()
        Dim oParams(0) As OleDb.OleDbParameter
        oParams(0) = New OleDb.OleDbParameter("@JOBNAME", JobName)
        oDt = oKhData.FillDataTable("ky_NETFetchCaseForPrintJob", oParams)
        If (oDt.Rows.Count > 0) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''Sub to get the most Recent Case For the Handler logged in  inside the printstate table
    Public Sub GetCurrentCase()
        ' Shows CODE, Name and DESCRIPTION from the first row for the handler. With no rows the
        ' case fields stay as they are; a database error, or a column value such as DBNull that
        ' cannot convert to text, is reported in a message box.
        Dim oDt As New DataTable
        Dim odr As DataRow = Nothing
        Try
            Dim oParams(0) As OleDb.OleDbParameter
            oParams(0) = New OleDb.OleDbParameter("@HANDLER", _sHandler)
            oDt = oKhData.FillDataTable("ky_NETPGetMostRecentMatterHeader", oParams)
            If (oDt IsNot Nothing) Then
                If (oDt.Rows.Count > 0) Then
                    odr = oDt.Rows(0)
                    txtCase.Text = odr("CODE")
                    lblCase.Visibility = Windows.Visibility.Visible
                    lblMatterDescription.Visibility = Windows.Visibility.Visible
                    lblCase.Text = odr("Name")
                    lblMatterDescription.Text = odr("DESCRIPTION")
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''Sub to drag the window by the mouse 
    Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' DragMove from the left-button handler lets the user move the window by pressing on any
        ' part of it that does not handle the click itself.
        MyBase.OnMouseLeftButtonDown(e)
        Me.DragMove()
    End Sub

    ''' <summary>
    ''' The ListBox shows strText, the document name; strValue keeps the whole record for
    ''' SelectionChanged.
    ''' </summary>
    Public Class Item
        Public strText As String
        Public strValue As String
        Public Overrides Function ToString() As String
            Return strText
        End Function
    End Class

End Class
