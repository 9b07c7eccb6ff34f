' Stand-in for PrinterQueueWatch, the printer queue monitor, which the package registry does not serve.
' Each watched queue is read through System.Printing about once a second on a thread of its own.
Imports System.Collections.Generic
Imports System.Printing
Imports System.Threading

Namespace PrinterQueueWatch

    Public Class PrintJob
        Public Property PrinterName As String
        Public Property JobId As Integer
        Public Property Document As String
        Public Property PagesPrinted As Integer
        Public Property UserName As String
    End Class

    ''' <summary>
    ''' The jobs in the queue keyed by job id in ascending order, so Last() is the newest.
    ''' </summary>
    Public Class PrintJobCollection
        Inherits SortedList(Of Integer, PrintJob)
    End Class

    Public Class PrinterMonitorComponent

        Public Delegate Sub PrinterEventHandler(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Raised on the watching thread, one event at a time, when a job id appears that was
        ''' not in the queue before; PrintJobs holds the queue's jobs by then.
        ''' </summary>
        Public Event PrinterInformationChanged As PrinterEventHandler

        Public Property PrintJobs As New PrintJobCollection

        Public Sub AddPrinter(ByVal name As String)
            Dim oWatcher As New Thread(Sub() WatchQueue(name)) With {.IsBackground = True}
            oWatcher.Start()
        End Sub

        Private Sub WatchQueue(ByVal name As String)
            Dim oQueue As PrintQueue
            Dim lstSeen As HashSet(Of Integer)
            Try
                ' A "\\server\queue" name is opened through that print server.
                Dim iSeparator As Integer = name.LastIndexOf("\"c)
                If name.StartsWith("\\") AndAlso iSeparator > 1 Then
                    oQueue = New PrintServer(name.Substring(0, iSeparator)).GetPrintQueue(name.Substring(iSeparator + 1))
                Else
                    oQueue = New LocalPrintServer().GetPrintQueue(name)
                End If
                lstSeen = New HashSet(Of Integer)(ReadQueue(oQueue, name).Keys)
            Catch ex As Exception
                Return
            End Try

            Do
                Thread.Sleep(1000)
                Try
                    Dim oJobs As PrintJobCollection = ReadQueue(oQueue, name)
                    Dim lNewJob As Boolean = False
                    For Each iJobId As Integer In oJobs.Keys
                        If lstSeen.Add(iJobId) Then lNewJob = True
                    Next
                    If lNewJob Then
                        PrintJobs = oJobs
                        RaiseEvent PrinterInformationChanged(Me, EventArgs.Empty)
                    End If
                Catch ex As Exception
                    ' A queue that can't be read this time is read again on the next pass.
                End Try
            Loop
        End Sub

        Private Shared Function ReadQueue(ByVal oQueue As PrintQueue, ByVal name As String) As PrintJobCollection
            Dim oJobs As New PrintJobCollection
            Using oInfos As PrintJobInfoCollection = oQueue.GetPrintJobInfoCollection()
                For Each oInfo As PrintSystemJobInfo In oInfos
                    oJobs(oInfo.JobIdentifier) = New PrintJob With {.PrinterName = name, .JobId = oInfo.JobIdentifier,
                        .Document = oInfo.Name, .PagesPrinted = oInfo.NumberOfPagesPrinted, .UserName = oInfo.Submitter}
                Next
            End Using
            Return oJobs
        End Function

    End Class

End Namespace
