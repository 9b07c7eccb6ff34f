' Stand-in for KeyhouseData.KHData, the case database's data layer, which can't be had here.
' It keeps the tables of the three procedures that the program calls in KHData.xml beside the
' program, read anew for each call and written after each change.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO

Namespace KeyhouseData

    Public Class KHData

        Private Shared ReadOnly sDataFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KHData.xml")
        Private Shared ReadOnly oFileLock As New Object
        Private oData As DataSet

        Private Function LoadData() As DataSet
            oData = New DataSet()
            oData.ReadXml(sDataFile, XmlReadMode.ReadSchema)
            Return oData
        End Function

        Friend ReadOnly Property Matters As DataTable
            Get
                SyncLock oFileLock
                    Return LoadData().Tables("Matters")
                End SyncLock
            End Get
        End Property

        Public Function FillDataTable(ByVal sProcedure As String, ByVal arParameters As OleDbParameter()) As DataTable
            Dim sValue As String = ParameterValue(arParameters, "@JOBNAME")
            SyncLock oFileLock
                Dim oJobs As DataTable = LoadData().Tables("PrintJobDetails")
                Select Case sProcedure
                    Case "ky_NETFetchCaseForPrintJob"
                        Dim oResult As DataTable = oJobs.Clone()
                        For Each oRow As DataRow In oJobs.Rows
                            If oRow("DEVICENAME").ToString() & oRow("JOBID").ToString() & oRow("LOGGEDINUSER").ToString() = sValue Then
                                oResult.ImportRow(oRow)
                            End If
                        Next
                        Return oResult
                    Case "ky_NETPGetMostRecentMatterHeader"
                        Dim oResult As DataTable = oData.Tables("Matters").Clone()
                        Dim sCaseCode As String = String.Empty
                        For Each oRow As DataRow In oJobs.Rows
                            If oRow("HANDLER").ToString() = sValue AndAlso oRow("CASECODE").ToString() <> String.Empty Then
                                sCaseCode = oRow("CASECODE").ToString()
                            End If
                        Next
                        For Each oRow As DataRow In oData.Tables("Matters").Rows
                            If sCaseCode <> String.Empty AndAlso oRow("CODE").ToString() = sCaseCode Then
                                oResult.ImportRow(oRow)
                                Exit For
                            End If
                        Next
                        Return oResult
                End Select
            End SyncLock
            Throw New ArgumentException("Unknown procedure: " & sProcedure)
        End Function

        Public Function ExecuteNonQuery(ByVal sProcedure As String, ByVal arParameters As OleDbParameter()) As Integer
            If sProcedure <> "ky_NETCONInsertPrintJobDetails" Then
                Throw New ArgumentException("Unknown procedure: " & sProcedure)
            End If
            If ParameterValue(arParameters, "@FUNCTION") <> "Insert" Then
                Return 0
            End If
            SyncLock oFileLock
                Dim oJobs As DataTable = LoadData().Tables("PrintJobDetails")
                Dim oRow As DataRow = oJobs.NewRow()
                For Each oParameter As OleDbParameter In arParameters
                    oRow(oParameter.ParameterName.TrimStart("@"c)) = oParameter.Value
                Next
                oJobs.Rows.Add(oRow)
                oData.WriteXml(sDataFile, XmlWriteMode.WriteSchema)
            End SyncLock
            Return 1
        End Function

        Public Sub CloseConnection()
            oData = Nothing
        End Sub

        Private Shared Function ParameterValue(ByVal arParameters As OleDbParameter(), ByVal sName As String) As String
            For Each oParameter As OleDbParameter In arParameters
                If oParameter.ParameterName = sName Then
                    Return Convert.ToString(oParameter.Value)
                End If
            Next
            Return String.Empty
        End Function

    End Class

End Namespace
