' Loads one daily record, looked up by an ID through a named stored procedure, and copies its
' columns into the DailyRec row of a new DailyTable. TryLoadDailyTable runs on the connection the
' caller passes in; nothing here opens or closes that connection. Only the first row returned is
' read, and each column is converted with a fallback value. Success and failure are reported
' through the Boolean result, with failures also sent to ErrorHandler.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.Common
Imports RenleTro.CabineTRACK.Omega
Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData
#Region "Private support methods"
    ''' <summary>
    ''' DTable is an output argument; the return value says whether DTable holds a fully loaded
    ''' record.
    ''' </summary>
    Private Function TryLoadDailyTable(ByVal AConn As IDbConnection, ByVal SPName As String, ByVal AIDValue As String, ByRef DTable As DailyTable) As Boolean
        Dim Result As Boolean = False
        ' Cleared first so a missing record leaves the caller with Nothing instead of an object
        ' from an earlier call.
        DTable = Nothing
        If LoggingVerbose Then
            LogCTEvent("Entered Loading Daily Rec Params", EventLogEntryType.Information)
        End If
        Try
            ' The command and the reader below are disposed by their Using blocks, even when an
            ' exception leaves this method early.
            Using C As IDbCommand = AConn.CreateCommand()
                DBUtil.SetSPName(C, SPName)
                ' The parameter name depends on the provider: SqlClient gets "PIKID" and ODBC gets
                ' "@PIKID". For any other connection type no parameter is added, and the procedure
                ' runs without one.
                If TypeOf AConn Is SqlClient.SqlConnection Then
                    DBUtil.AddParamWithValue(C.Parameters, "PIKID", AIDValue)
                ElseIf TypeOf AConn Is OdbcConnection Then
                    DBUtil.AddParamWithValue(C.Parameters, "@PIKID", AIDValue)
                End If
                Using DR As IDataReader = C.ExecuteReader()
                    If LoggingVerbose Then
                        LogCTEvent("DailyRecParams Select completed", EventLogEntryType.Information)
                    End If
                    ' Only the first row is used; any further rows the procedure returns are
                    ' ignored.
                    If DR.Read() Then
                        DTable = New DailyTable()
                        DTable.DailyRec = CreateColumnSchema()
                        With DTable.DailyRec
                            ' The second argument to each converter is its fallback, so the text
                            ' columns here fall back to "" and the numeric columns to 0.
                            DBUtil.SetDataRowValueIfColumnExists(.User, DBUtil.AsString(GetDataReaderValue(DR, "USERID"), ""))
                            DBUtil.SetDataRowValueIfColumnExists(.Term, DBUtil.AsString(GetDataReaderValue(DR, "TERMINALNAME"), ""))
                            DBUtil.SetDataRowValueIfColumnExists(.App, DBUtil.AsString(GetDataReaderValue(DR, "APP"), ""))
                            DBUtil.SetDataRowValueIfColumnExists(.Action, DBUtil.AsString(GetDataReaderValue(DR, "ACTION"), ""))
                            DBUtil.SetDataRowValueIfColumnExists(.TotalLines, DBUtil.AsInt64(GetDataReaderValue(DR, "TOTALLINES"), 0))
                            ' Start and end times fall back to DateTime.MinValue, which callers
                            ' can test for to detect a missing time.
                            DBUtil.SetDataRowValueIfColumnExists(.StartTime, BaseUtil.DateOf(GetDataReaderValue(DR, "STARTTIME"), DateTime.MinValue))
                            DBUtil.SetDataRowValueIfColumnExists(.EndTime, BaseUtil.DateOf(GetDataReaderValue(DR, "ENDTIME"), DateTime.MinValue))
                            ' The hour fields are filled from HR04 to HR23 and then HR01 to HR03.
                            ' The order has no effect, because each field is set independently
                            ' from its own column.
                            DBUtil.SetDataRowValueIfColumnExists(.Hours04, DBUtil.AsDouble(GetDataReaderValue(DR, "HR04_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours05, DBUtil.AsDouble(GetDataReaderValue(DR, "HR05_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours06, DBUtil.AsDouble(GetDataReaderValue(DR, "HR06_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours07, DBUtil.AsDouble(GetDataReaderValue(DR, "HR07_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours08, DBUtil.AsDouble(GetDataReaderValue(DR, "HR08_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours09, DBUtil.AsDouble(GetDataReaderValue(DR, "HR09_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours10, DBUtil.AsDouble(GetDataReaderValue(DR, "HR10_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours11, DBUtil.AsDouble(GetDataReaderValue(DR, "HR11_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours12, DBUtil.AsDouble(GetDataReaderValue(DR, "HR12_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours13, DBUtil.AsDouble(GetDataReaderValue(DR, "HR13_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours14, DBUtil.AsDouble(GetDataReaderValue(DR, "HR14_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours15, DBUtil.AsDouble(GetDataReaderValue(DR, "HR15_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours16, DBUtil.AsDouble(GetDataReaderValue(DR, "HR16_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours17, DBUtil.AsDouble(GetDataReaderValue(DR, "HR17_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours18, DBUtil.AsDouble(GetDataReaderValue(DR, "HR18_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours19, DBUtil.AsDouble(GetDataReaderValue(DR, "HR19_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours20, DBUtil.AsDouble(GetDataReaderValue(DR, "HR20_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours21, DBUtil.AsDouble(GetDataReaderValue(DR, "HR21_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours22, DBUtil.AsDouble(GetDataReaderValue(DR, "HR22_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours23, DBUtil.AsDouble(GetDataReaderValue(DR, "HR23_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours01, DBUtil.AsDouble(GetDataReaderValue(DR, "HR01_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours02, DBUtil.AsDouble(GetDataReaderValue(DR, "HR02_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.Hours03, DBUtil.AsDouble(GetDataReaderValue(DR, "HR03_HOURS"), 0))
                            DBUtil.SetDataRowValueIfColumnExists(.BenchTimeMS, DBUtil.AsInt64(GetDataReaderValue(DR, "BENCHTIMEMS"), 0))
                            ' These four text columns are converted without an explicit fallback,
                            ' unlike USERID through ACTION above.
                            DBUtil.SetDataRowValueIfColumnExists(.Summary, DBUtil.AsString(GetDataReaderValue(DR, "SUMMARY")))
                            DBUtil.SetDataRowValueIfColumnExists(.Status, DBUtil.AsString(GetDataReaderValue(DR, "STATUS")))
                            DBUtil.SetDataRowValueIfColumnExists(.OutputParams, DBUtil.AsString(GetDataReaderValue(DR, "OUTPUTPARAMS")))
                            DBUtil.SetDataRowValueIfColumnExists(.InputParams, DBUtil.AsString(GetDataReaderValue(DR, "INPUTPARAMS")))
                        End With
                        ' This is the only place Result becomes True, so a True return means every
                        ' mapping step above finished.
                        Result = True
                    Else
                        ' ErrorHandler's return value is ignored here. Result stays False and
                        ' DTable stays Nothing.
                        ErrorHandler(CT_ERR_RECORD_NOT_FOUND, "Error loading the daily rec.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' If the exception happens during the mapping, DTable already refers to a partly
            ' filled object, so callers should rely on the return value, not on DTable being
            ' non-Nothing.
            Return ErrorHandler(CT_ERR_GENERIC_ERROR, ex, GetCurrentMethodName())
        End Try
        ' Reached after a successful read or after the record-not-found branch.
        Return Result
    End Function

#End Region

End Class
End Namespace
