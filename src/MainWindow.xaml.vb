' Shows one print job's details, passed as strings to the constructor, and lets the user attach a
' matter code to it before recording the job as printed or cancelled. The constructor fills the
' text boxes and the system IP, then GetCurrentCase preloads the handler's most recent matter; the
' lookup button can replace that matter through MatSearch. OK and Cancel both call
' AddPrintJobDetails, which reads every value back from the controls, so the controls act as the
' window's shared state. Progress and failures go to the Windows event log under one source.
Imports KHWPFMatSearch
Imports KeyhouseData
Imports System.Data.OleDb
Imports IxdeZo.PrintWatch
Imports System.Management
Imports System.Data
Imports System.Windows.Threading
Imports System.Net

Public Class MainWindow
    ''' <summary>
    ''' ToString returns strText, so any list control holding Item objects shows that text rather
    ''' than the type name.
    ''' </summary>
    Public Class Item

        Public strText As String
        Public strValue As String
        Public Overrides Function ToString() As String
            Return strText
        End Function
    End Class

    Public _sHandler As String = String.Empty
    Dim hostname As String = String.Empty
    Dim ip As New IPHostEntry
    ''' <summary>
    ''' Shared by AddPrintJobDetails and GetCurrentCase; the matter lookup builds and closes its own
    ''' KHData instead.
    ''' </summary>
    Dim oKhData = New KHData
    Dim timer As Threading.DispatcherTimer
    ''' <summary>
    ''' Source and MachineName are assigned at the start of the constructor, ahead of every
    ''' WriteEntry call in this class.
    ''' </summary>
    Dim mainerrlog As New EventLog

    ''' <summary>
    ''' Every argument arrives as text; NoOfPages is converted to a number only when the job is
    ''' saved.
    ''' </summary>
    Public Sub New(ByVal JobId As String, ByVal Handler As String, ByVal deviceName As String, ByVal fileName As String, ByVal NoOfPages As String, ByVal loggedinUser As String)

        InitializeComponent()

        ' Any failure here, the DNS lookup included, is logged and the window still opens with the
        ' fields set so far, possibly without an IP or a preloaded case.
        Try

            mainerrlog.Source = "PrintApplication-ClientMain"
            mainerrlog.MachineName = "."
            mainerrlog.WriteEntry("In Main Window, JOBID: " & JobId, EventLogEntryType.Information)

            txtDeviceName.Text = deviceName
            txtJobID.Text = JobId
            txtFileName.Text = fileName
            txtNoOfPages.Text = NoOfPages
            txtLoggedInUser.Text = loggedinUser
            txtLoggedInHandler.Text = Handler
            _sHandler = Handler

            hostname = Dns.GetHostName()
            ' An empty address list gives Math.Min(1, -1) = -1; the indexing then throws, is
            ' caught below, and GetCurrentCase is skipped.
            ip = Dns.GetHostEntry(hostname)
            ' The host's second address is used; a host with a single address uses that one.
            txtSystemIP.Text = ip.AddressList(Math.Min(1, ip.AddressList.Length - 1)).ToString()

            ' Runs last because it relies on _sHandler having been assigned above.
            GetCurrentCase()

        Catch ex As Exception
            mainerrlog.WriteEntry(ex.ToString() & " JOBID:" & JobId, EventLogEntryType.Error)
        End Try


    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The cancel is recorded before closing; a failed save is logged and the window still
        ' closes.
        AddPrintJobDetails("Cancelled")
        Me.Close()

    End Sub
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' A failed save keeps the window open with the error shown, so OK can be pressed again.
        If Not AddPrintJobDetails("Printed") Then Return
        ' Clearing happens only after a successful save, just before the window closes.
        txtCase.Text = String.Empty
        lblCase.Text = String.Empty
        lblMatterDescription.Text = String.Empty
        lblCase.Visibility = Windows.Visibility.Collapsed
        lblMatterDescription.Visibility = Windows.Visibility.Collapsed
        Me.Close()

    End Sub

    Private Sub btnMatterLookup_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim lDoSearch As Boolean
        Dim xDOMDocument As Xml.XmlDocument = Nothing
        ' A single "Select" choice, marked as the default, is offered to the search dialog.
        Dim lstSearchChoices = New List(Of MatterSearchChoice)
        Dim oItem = New MatterSearchChoice
        oItem.ButtonOption = "Select"
        oItem.DefaultOption = True
        lstSearchChoices.Add(oItem)

        ' A dedicated connection for the search, closed as soon as the dialog returns.
        Dim oConn As New KHData
        Dim oMatSearch As MatSearch = New MatSearch

        oMatSearch.oConn = oConn

        Dim oMatterListEntry As MatterListEntry = Nothing
        oMatSearch.AdvancedMatterSearchForFramework(Window.GetWindow(Me), IntPtr.Zero, _sHandler, "", lDoSearch, lstSearchChoices, oMatterListEntry, False, False, False, "", xDOMDocument)

        oConn.CloseConnection()

        ' If no matter was chosen the entry is still Nothing, so the case already shown, such as
        ' the one preloaded by GetCurrentCase, is kept.
        If oMatterListEntry IsNot Nothing Then
            txtCase.Text = oMatterListEntry.Matter
            lblCase.Visibility = Windows.Visibility.Visible
            lblMatterDescription.Visibility = Windows.Visibility.Visible
            lblCase.Text = oMatterListEntry.Name
            lblMatterDescription.Text = oMatterListEntry.Description

        End If
    End Sub

    ''' <summary>
    ''' Clears the job fields only; the handler, system IP and case labels are left as they are.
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
    ''' Status is stored as given; the buttons pass "Printed" or "Cancelled". Returns False
    ''' when the save fails.
    ''' </summary>
    Private Function AddPrintJobDetails(ByVal Status As String) As Boolean
        Dim intReturn As Integer

        Try

            mainerrlog.WriteEntry("AddPrintJobDetails: In Insert Function Main window, JOBID: " & txtJobID.Text.Trim(), EventLogEntryType.Information)

            ' Declared with upper bound 9, so it holds the ten parameters at indexes 0 to 9. For
            ' example, a page count of "12" is sent as 12, while "" or "12.5" throws before
            ' anything is saved.
            Dim arParameters(9) As System.Data.OleDb.OleDbParameter
            arParameters(0) = New OleDbParameter("@CASECODE", txtCase.Text)
            arParameters(1) = New OleDbParameter("@HANDLER", txtLoggedInHandler.Text)
            arParameters(2) = New OleDbParameter("@JOBID", txtJobID.Text)
            arParameters(3) = New OleDbParameter("@FILENAME", txtFileName.Text)
            arParameters(4) = New OleDbParameter("@DEVICENAME", txtDeviceName.Text)
            ' A page count that is not a whole number throws here, so nothing is recorded.
            arParameters(5) = New OleDbParameter("@NOOFPAGES", Convert.ToInt32(txtNoOfPages.Text))
            arParameters(6) = New OleDbParameter("@LOGGEDINUSER", txtLoggedInUser.Text)
            arParameters(7) = New OleDbParameter("@FUNCTION", "Insert")
            arParameters(8) = New OleDbParameter("@STATUS", Status)
            arParameters(9) = New OleDbParameter("@SYSTEMIP", txtSystemIP.Text)

            mainerrlog.WriteEntry("AddPrintJobDetails: JOBID: " & txtJobID.Text & " Filename: " & txtFileName.Text & " Devicename: " & txtDeviceName.Text & " noofpages: " & txtNoOfPages.Text & " loggedinuser: " & txtLoggedInUser.Text, EventLogEntryType.Information)

            ' intReturn is only logged; success is decided by whether an exception was thrown.
            intReturn = oKhData.ExecuteNonQuery("ky_NETCONInsertPrintJobDetails", arParameters)

            mainerrlog.WriteEntry("AddPrintJobDetails: Details saved Main window, JOBID: " & txtJobID.Text.Trim() & " intReturn:" & intReturn.ToString(), EventLogEntryType.Information)
            Return True

        Catch ex As Exception
            mainerrlog.WriteEntry(ex.ToString() & " JOBID: " & txtJobID.Text, EventLogEntryType.Error)
            ' Showing the message here is what the OK handler relies on when it keeps the window
            ' open after a failure.
            lblErrorMsg.Content = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Only the first returned row is used; an empty or Nothing result leaves the controls
    ''' unchanged.
    ''' </summary>
    Public Sub GetCurrentCase()

        Dim objDataTable As DataTable = New DataTable
        Dim objDataRow As DataRow = Nothing

        Try

            mainerrlog.WriteEntry("GetCurrentCase: Fetching Recent Case details", EventLogEntryType.Information)
            'Fetch the recent case details based on the logged in Handler
            Dim arParameters(0) As System.Data.OleDb.OleDbParameter
            arParameters(0) = New OleDbParameter("@JOBNAME", _sHandler)
            objDataTable = oKhData.FillDataTable("ky_NETPGetMostRecentMatterHeader", arParameters)
            If objDataTable IsNot Nothing Then
                If objDataTable.Rows.Count > 0 Then
                    ' Populate controls with the recent case's details.
                    objDataRow = objDataTable.Rows(0)
                    ' Column values are converted to text implicitly; a DBNull value throws, is
                    ' logged below, and can leave txtCase filled while the labels are not.
                    txtCase.Text = objDataRow("CODE")
                    lblCase.Visibility = Windows.Visibility.Visible
                    lblMatterDescription.Visibility = Windows.Visibility.Visible
                    lblCase.Text = objDataRow("Name")
                    lblMatterDescription.Text = objDataRow("DESCRIPTION")
                End If
            End If

            mainerrlog.WriteEntry("GetCurrentCase: Completed", EventLogEntryType.Information)

        Catch ex As Exception
            mainerrlog.WriteEntry(ex.ToString(), EventLogEntryType.Error)
        End Try


    End Sub
    Private Sub MainWindow_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles MyBase.MouseLeftButtonDown
        ' The base handler runs first, then DragMove lets a left-button press anywhere on the
        ' window move it.
        MyBase.OnMouseLeftButtonDown(e)
        Me.DragMove()
    End Sub

End Class
