' Runs as a hidden window that watches every installed printer and, when a printer reports a
' change while jobs are queued, gathers details of the newest job. It confirms them against the
' Windows print service operational event log, stores them through the KHData object and opens a
' MainWindow for the user. Control flows from the PrinterInformationChanged handler to
' GetJobDetails, then to CheckIfLogExists, which polls GetEventLogDetails and calls
' AddPrintJobDetails, then to GetJobDetailsFromtable, which dispatches OpenPrintForm. These steps
' share job state through class fields such as JobId, fileName, deviceName, NoOfPages,
' loggedinUser and LogFound, so each step reads what the one before it wrote. Most failures are
' written to errlog instead of being raised.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Diagnostics
Imports System.Net
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports KeyhouseData
Imports Microsoft.Win32
Imports PrinterQueueWatch
Imports System.Drawing.Printing

''' <summary>
''' Interaction logic for HomePage.xaml
''' </summary>
Public Class HomePage
    Inherits System.Windows.Window

    ''' <summary>
    ''' Holds the installed printer names that GetPrinterList fills and AssignChangeFlagEvent reads;
    ''' it is created in code, so it is not shown unless added to the window.
    ''' </summary>
    Public lstPrinterList As ListBox = New ListBox()
    Private Handler As String = String.Empty
    Private hostname As String = String.Empty
    Private ip As IPHostEntry = New IPHostEntry()
    ''' <summary>
    ''' Declared As Object, so FillDataTable and ExecuteNonQuery are bound late at run time, and a
    ''' wrong name or signature fails only when the call is made.
    ''' </summary>
    Private oKhData As Object = New KHData()
    Private CopiesCount As Integer = 0
    Private JobId As String
    Private NoOfPages As String
    Private jobname As String = String.Empty
    Private deviceName As String
    Private fileName As String
    Private loggedinUser As String
    Private SystemIP As String
    Private statusMessage As String
    ''' <summary>
    ''' GetEventLogDetails sets this when a matching event is found, and AddPrintJobDetails clears
    ''' it, so it carries between polls of one job but starts false for the next.
    ''' </summary>
    Private LogFound As Boolean = False
    Dim errlog As EventLog = New EventLog()

    ''' <summary>
    ''' The order matters: the printer list must be filled before AssignChangeFlagEvent attaches one
    ''' monitor per listed printer, and errlog needs its Source before any step writes to it.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        GetPrinterList()
        errlog.Source = "PrintApplication-Client"
        errlog.MachineName = "."
        CreateRegEntry()
        AssignChangeFlagEvent()
        ' The window stays hidden; it only hosts the monitors and the dispatcher used to open
        ' MainWindow.
        Me.Visibility = Windows.Visibility.Hidden


    End Sub

    Public Sub CreateRegEntry()
        Try
            ' Writing under HKLM needs administrative rights; without them a SecurityException is
            ' logged and the subkey is not created.
            Dim eventlog As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\EventLog\", True)
            Dim kyevent As RegistryKey = eventlog.CreateSubKey("Microsoft-Windows-PrintService/Operational")
            ' An empty value name sets the key's default value.
            kyevent.SetValue("", "Microsoft-Windows-PrintService/Operational")
            ' Close and Dispose of regkey object   
            eventlog.Close()
            kyevent.Close()
        Catch e As SecurityException
            ' The user does not have the permissions required to create an Event Log Entry
            ' in the registry.
            errlog.WriteEntry(e.ToString(), EventLogEntryType.Error)
        End Try
    End Sub

    Private Sub AddedPrinterJob(sender As Object, e As EventArgs)
        Try
            ' With no jobs in the printer's collection nothing is processed, but the entry below
            ' is still written.
            If DirectCast(sender, PrinterMonitorComponent).PrintJobs.Count <> 0 Then
                errlog.WriteEntry("AddedPrinterJob: PrintJobs.Count > 0", EventLogEntryType.Information)
                GetJobDetails(DirectCast(sender, PrinterMonitorComponent).PrintJobs)
                CheckIfLogExists()
                ' jobname was built in GetJobDetails from the monitor's values, so values that the
                ' event log poll replaces do not change this lookup key.
                GetJobDetailsFromtable()
            End If
            errlog.WriteEntry("AddedPrinterJob: PrintJob esc code", EventLogEntryType.Information)
        Catch ex As Exception
            errlog.WriteEntry(ex.ToString(), EventLogEntryType.Error)

        End Try

    End Sub

    Public Sub OpenPrintForm()
        Try
            ' In VB, comparing Nothing with String.Empty gives equal, so an unset fileName is
            ' skipped as well.
            If fileName <> String.Empty Then
                ' Only a job owned by the current Windows user opens the form, so a job from
                ' another user on a watched printer is ignored in this session.
                If (loggedinUser = Environment.UserName) Then
                    errlog.WriteEntry(" OpenPrintForm: Opening Print Form", EventLogEntryType.Information)
                    Dim obwindow As MainWindow = New MainWindow(JobId, Handler, deviceName, fileName, NoOfPages, loggedinUser)
                    obwindow.Show()
                End If
            End If
        Catch ex As Exception
            errlog.WriteEntry(ex.ToString(), EventLogEntryType.Error)
        End Try


    End Sub

    Private Sub GetJobDetails(Printjobs As PrintJobCollection)

        ' An InvalidOperationException is caught without any log entry, which leaves the fields
        ' holding what they held for the previous job.
        Try
            ' Every field comes from the last entry of the collection.
            deviceName = Printjobs.Last().Value.PrinterName.ToString()
            JobId = Printjobs.Last().Value.JobId.ToString()
            fileName = Printjobs.Last().Value.Document.ToString()
            NoOfPages = Printjobs.Last().Value.PagesPrinted.ToString()
            loggedinUser = Printjobs.Last().Value.UserName.ToString()
            ' The parts are joined without separators, so printer "P1", job "12" and user "bob"
            ' give "P112bob"; this is the key that GetJobDetailsFromtable uses.
            jobname = deviceName + JobId + loggedinUser
            errlog.WriteEntry("GetJobDetails: Job details fetched JOBID: " & JobId, EventLogEntryType.Information)
        Catch ex As InvalidOperationException

        Catch ex As Exception
            errlog.WriteEntry(ex.ToString() & "JobId: " & JobId, EventLogEntryType.Error)
        End Try

    End Sub

    Public Sub GetJobDetailsFromtable()
        Dim dtgrid As DataTable = New DataTable()
        Try
            Dim Oleparameters As OleDbParameter() = {New OleDbParameter("@JOBNAME", jobname)}
            dtgrid = oKhData.FillDataTable("ky_NETFetchCaseForPrintJob", Oleparameters)
            ' When no row matches, the fields keep the values from the monitor and the event log.
            If (dtgrid.Rows.Count > 0) Then
                JobId = dtgrid.Rows(0).Item("JOBID").ToString
                fileName = dtgrid.Rows(0).Item("FileName").ToString
                deviceName = dtgrid.Rows(0).Item("DeviceName").ToString
                NoOfPages = dtgrid.Rows(0).Item("NoOfPages").ToString
                loggedinUser = dtgrid.Rows(0).Item("LoggedInUser").ToString
                errlog.WriteEntry("GetJobDetailsFromtable: Job found in DB", EventLogEntryType.Information)
            End If
            ' Takes the first command-line argument after the program path; if none was given the
            ' index fails, the exception is logged and no form opens.
            Handler = Environment.GetCommandLineArgs()(1)
            ' Dispatcher.Invoke runs OpenPrintForm on the window's thread and waits for it, so
            ' MainWindow is created on the thread that owns this window.
            Dispatcher.Invoke(Sub() OpenPrintForm())
        Catch ex As Exception
            errlog.WriteEntry(ex.ToString(), EventLogEntryType.Error)
        End Try
    End Sub

    Private Sub AssignChangeFlagEvent()
        For Each Item As String In lstPrinterList.Items
            ' Each printer gets its own monitor, but all of them share AddedPrinterJob and this
            ' window's job fields.
            Dim printerMonitor As PrinterMonitorComponent = New PrinterMonitorComponent()
            printerMonitor.AddPrinter(Item)
            AddHandler printerMonitor.PrinterInformationChanged, AddressOf AddedPrinterJob
        Next
    End Sub

    Public Sub GetPrinterList()
        For Each o As Object In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            lstPrinterList.Items.Add(o)
        Next
    End Sub

    Public Sub CheckIfLogExists()
        Try
            Const naptime As Integer = 2000

            ' Sixteen passes with a two-second sleep before each, so a job is waited on for up to
            ' about 32 seconds; the sleep blocks the thread that raised the printer event.
            For i As Integer = 0 To 15
                Thread.Sleep(naptime)
                If LogFound = False Then
                    GetEventLogDetails()
                Else
                    Exit For
                End If
            Next
            ' If no match is found after all passes, nothing is stored and LogFound stays false.
            If LogFound = True Then
                AddPrintJobDetails()
            End If

        Catch ex As Exception
            errlog.WriteEntry(ex.ToString() & " LogFound: " & LogFound.ToString(), EventLogEntryType.Error)

        End Try
    End Sub

    Public Sub GetEventLogDetails()

        Dim PrintEventLog As EventLog = New EventLog()
        Try
            PrintEventLog.Log = "Microsoft-Windows-PrintService/Operational"
            PrintEventLog.MachineName = "."
            ' Each poll reads the copies afresh, so a count from an earlier job is not reused.
            CopiesCount = 0
            For Each eventEntry As EventLogEntry In PrintEventLog.Entries

                ' Only entries from the last ten minutes with instance id 307 are considered, and
                ' the job is matched on the first replacement string.
                If eventEntry.InstanceId = 307 And eventEntry.TimeGenerated >= DateTime.Now.AddMinutes(-10) Then
                    If eventEntry.ReplacementStrings(0) = JobId Then

                        ' Indices 1, 2, 4 and 7 overwrite the file name, user, printer and page
                        ' count taken from the monitor.
                        fileName = eventEntry.ReplacementStrings(1)
                        loggedinUser = eventEntry.ReplacementStrings(2)
                        deviceName = eventEntry.ReplacementStrings(4)
                        NoOfPages = eventEntry.ReplacementStrings(7)
                        LogFound = True
                    End If
                End If
                If eventEntry.InstanceId = 815 And eventEntry.TimeGenerated >= DateTime.Now.AddMinutes(-10) Then
                    If eventEntry.ReplacementStrings(0) = JobId Then
                        ' Entries are read in log order, so a later matching 815 entry overrides
                        ' an earlier one.
                        CopiesCount = Convert.ToInt32(eventEntry.ReplacementStrings(7))
                    End If

                End If
            Next

            ' For example, 3 pages and 2 copies give "6". With no copies entry the page count is
            ' left as read, and a non-numeric value throws, is logged, and leaves NoOfPages
            ' unchanged.
            If CopiesCount <> 0 Then
                NoOfPages = (Convert.ToInt32(NoOfPages) * CopiesCount).ToString()
            End If

        Catch ex As Exception
            errlog.WriteEntry(ex.ToString() & " LogFound: " & LogFound.ToString(), EventLogEntryType.Error)
        Finally
            ' Dispose runs whether the read succeeded or not.
            PrintEventLog.Dispose()
        End Try

    End Sub

    Private Sub AddPrintJobDetails()

        Try
            errlog.WriteEntry("AddPrintJobDetails: In Insert function client, JOBID: " & JobId, EventLogEntryType.Information)
            ' LogFound is cleared before the insert, so the next job's poll starts fresh even if
            ' the insert throws.
            LogFound = False
            ' Case code, handler, status and system IP are sent empty; NoOfPages must be numeric,
            ' or the conversion throws and nothing is saved.
            Dim oleParams As OleDbParameter() = {New OleDbParameter("@CASECODE", ""), New OleDbParameter("@HANDLER", ""),
                New OleDbParameter("@JOBID", JobId), New OleDbParameter("@FILENAME", fileName),
                New OleDbParameter("@DEVICENAME", deviceName), New OleDbParameter("@NOOFPAGES", Convert.ToInt32(NoOfPages.ToString())),
                New OleDbParameter("@LOGGEDINUSER", loggedinUser), New OleDbParameter("@FUNCTION", "Insert"),
                New OleDbParameter("@STATUS", ""), New OleDbParameter("@SYSTEMIP", "")}

            errlog.WriteEntry("AddPrintJobDetails: Parameter Read Client, JOBID: " & JobId, EventLogEntryType.Information)
            oKhData.ExecuteNonQuery("ky_NETCONInsertPrintJobDetails", oleParams)
            errlog.WriteEntry("AddPrintJobDetails: Details saved client , JOBID: " & JobId, EventLogEntryType.Information)


        Catch ex As Exception
            errlog.WriteEntry(ex.ToString() & " LogFound: " & LogFound.ToString(), EventLogEntryType.Error)

        End Try

    End Sub

End Class
