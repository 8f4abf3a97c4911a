' Two private helpers of CabineTRACKData write one scan to the database through a SqlCommand the
' caller supplies: one runs the stored procedure for the daily record, the other runs the
' procedure for a tag observation tied to that record. Each clears and rebuilds the command's
' parameters, sets the procedure name from Constants, and counts as successful only when
' Database.ExecuteSprocNonQuery returns SUCCESS_RETURN_VALUE. Both share the same command object,
' so each call replaces the parameters left by the previous one. On failure, each logs a summary
' of the record's fields and returns False.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "

Imports <xmlns:ns="CabineTRACKCoreConfig.xsd">

Imports System.Data.SqlClient

Imports RenleTro.Logger

#End Region

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

#Region " Private Methods "


    ''' <summary>
    ''' Despite its name, conn is a command, not a connection. Its connection is whatever the caller
    ''' set up.
    ''' </summary>
    Private Function InsertDailyRecord(
        ByVal conn As SqlCommand,
        ByVal DReC As RenleTro.CabineTRACK.Omega.DailyRecord
   ) As Boolean

        'Upon success, this function will return true
        Dim FunctionReturnValue As Boolean = False
        ' Nothing assigns this before the check below, so the failure log always uses the
        ' formatted field summary.
        Dim pSql_Error_MSG As String = ""

        Try
            ' The command is reused between calls, so old parameters must be cleared. Otherwise
            ' they would be sent to this procedure as well.
            conn.Parameters.Clear()
            conn.CommandText = Constants.Sproc_CommandText_InsertInterfaceBarcodeNoDupes

            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Bar_Code", DReC.Bar_Code, 50, Constants.VarChar_Code_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@StationNum", DReC.StationNum))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Bar_Code2", DReC.Bar_Code2, 50, Constants.VarChar_Code_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@visualind", DReC.visualind, 50, Constants.VarChar_Code_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Scan_Date", DReC.Scan_Date, Constants.SqlDate_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Result", DReC.Result))
            ' @SPart is always sent as the fixed text "N/A" and does not come from the record.
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@SPart", "N/A", 50, Constants.VarChar_Code_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@tag_id", DReC.tag_id, 50, Constants.VarChar_Code_Value <> 0))

            ' Any return value other than SUCCESS_RETURN_VALUE is treated as a failure, just like
            ' an exception.
            FunctionReturnValue = Database.ExecuteSprocNonQuery(conn) = SUCCESS_RETURN_VALUE
        Catch ex As Exception
            CT_Log(LogLevel.Error, "Unable to run stored procedure in [Insert_Daily_Record_Conveyor()]", ex)
            ' After an exception, FunctionReturnValue stays False, so the field summary below is
            ' also logged. One failure therefore produces two error entries.
            Close_Connection()
            End Try

        If Not FunctionReturnValue Then
            If String.IsNullOrEmpty(pSql_Error_MSG) Then
                ' Scan_Time appears in the log even though it is not a parameter of this
                ' procedure.
                pSql_Error_MSG = String.Format("BarCode = [{0}], " & _
                    "Station Num = [{1}], Scan Date = [{2}], Scan Time = [{3}] Visual = [{4}]",
                                                              DReC.Bar_Code,
                                                              DReC.StationNum.ToString(),
                                                              DReC.Scan_Date.ToString(),
                                                              DReC.Scan_Time,
                                                              DReC.visualind)
            End If
            CT_Log(LogLevel.Error, pSql_Error_MSG)
        End If

        Return FunctionReturnValue

    End Function

    ''' <summary>
    ''' The key fields (bar codes, date, time, station) come from the daily record. The visual
    ''' indicator, reason code and tag ID come from the observation.
    ''' </summary>
    Private Function InsertTagObservation(
        ByVal conn As SqlCommand,
        ByVal DRcd As RenleTro.CabineTRACK.Omega.DailyRecord,
        ByVal TOb As RenleTro.CabineTRACK.Omega.TagObservation
    ) As Boolean

        Dim FunctionReturnValue As Boolean = False
        Dim pSql_Error_MSG As String = ""

        Try
            conn.Parameters.Clear()
            conn.CommandText = Constants.Sproc_CommandText_InsertInterfaceReasonNoDupes

            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Bar_Code", DRcd.Bar_Code, 50, Constants.VarChar_Code_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Scan_Date", DRcd.Scan_Date, Constants.SqlDate_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Scan_Time", DRcd.Scan_Time, 50, Constants.VarChar_Code_Value <> 0))
            ' The observation's visualind is converted with CStr here. The daily record passes its
            ' own visualind directly.
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@visualind", CStr(TOb.visualind), 50, Constants.VarChar_Code_Value <> 0))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@StationNum", DRcd.StationNum))
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Manual_Override", TOb.ReasonCode))
            ' @Calibrate and @Err_Process are always sent as database null, through AddWithValue
            ' instead of CreateSQLParam.
            conn.Parameters.AddWithValue("@Calibrate", System.DBNull.Value)
            conn.Parameters.AddWithValue("@Err_Process", System.DBNull.Value)
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@Bar_Code2", DRcd.Bar_Code2, 50, Constants.VarChar_Code_Value <> 0))
            ' The tag ID here is the observation's SerializedTID, not the daily record's tag_id.
            conn.Parameters.Add(VBS_DBx.CreateSQLParam("@tag_id", TOb.SerializedTID, 50,
                                                       Constants.VarChar_Code_Value <> 0))

            FunctionReturnValue = Database.ExecuteSprocNonQuery(conn) = SUCCESS_RETURN_VALUE


        Catch ex As Exception
            CT_Log(LogLevel.Error, "Unable to run stored procedure in [Insert_Daily_Reason_Record_No_Dupes()]", ex)
            ' As in InsertDailyRecord, the connection is closed before the failure summary is
            ' written.
            Close_Connection()
        End Try


        If Not FunctionReturnValue Then
            If String.IsNullOrEmpty(pSql_Error_MSG) Then
                ' The fault code and fault text placeholders are always filled with empty strings.
                pSql_Error_MSG = String.Format("BarCode = [{0}], Scan Date = [{1}], Scan Time = [{2}], Visual Ind = [{3}], " & _
                                               "Station Num = [{4}], Reason Code = [{5}], " & _
                                               "Fault Code(may not be filled in) = [{6}], Fault Text = [{7}], " & _
                                               "BarCode2 = [{8}], Tag ID = [{9}]",
                                               DRcd.Bar_Code,
                                               DRcd.Scan_Date.ToString(),
                                               DRcd.Scan_Time,
                                               TOb.visualind,
                                               DRcd.StationNum.ToString(),
                                               TOb.ReasonCode.ToString(),
                                               "",
                                               "",
                                               DRcd.Bar_Code2,
                                               TOb.SerializedTID)
            End If
            CT_Log(LogLevel.Error, pSql_Error_MSG)
        End If
        Return FunctionReturnValue
    End Function

#End Region


End Class
End Namespace
