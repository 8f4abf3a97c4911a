' Writes one scanned daily record to an ODBC database using one of two parameterized insert
' commands stored in the project resources. One command is for plain readings and the other is for
' tagged open readings. The caller must pass a connection that is already open, because neither
' function opens it. An insert succeeds only if it reports exactly one affected row. Any other
' outcome, including a closed connection or a caught exception, logs a warning with the record's
' fields and passes the record to SaveDailyRecord with Pending status.
Imports System.Data.Odbc
Imports RenleTro
Imports RenleTro.CabineTRACK.Omega

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
	Implements ICabineTRACKData

	''' <summary>
	''' Parameters are added in the order the InsertReading text expects, because ODBC binds
	''' parameters by position, not by name.
	''' </summary>
	Private Function InsertScanRecord(ByVal _MSAccessConn As OdbcConnection, ByVal _DailyRecord As DailyRecord) As Boolean
		Dim b As Boolean = False
		Dim _LogText As String = String.Empty
		If _MSAccessConn.State = ConnectionState.Open Then
			Try
				Using _Command As OdbcCommand = _MSAccessConn.CreateCommand()
					_Command.CommandText = My.Resources.InsertReading
					_Command.Parameters.Add(New OdbcParameter(My.Resources.P_StationNum, _DailyRecord.StationNum))
					' Only the calendar date is sent here; the time of day goes separately as the
					' numeric Scan_Time.
					_Command.Parameters.Add(CreateParameter(My.Resources.P_ReadingDateTime,
															_DailyRecord.Scan_Date.Date,
															False))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_ReadingTimeUnits,
															_DailyRecord.Scan_Time,
															OdbcType.Double,
															False))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_VisualInd,
															_DailyRecord.visualind,
															OdbcType.Int,
															False))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_tag_id,
															_DailyRecord.tag_id,
															OdbcType.Text,
															False))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_Dec5BarCode,
															_DailyRecord.Bar_Code,
															OdbcType.Text,
															False))
					' An affected-row count other than 1 leaves b False, which sends the record
					' down the pending path below.
					b = _Command.ExecuteNonQuery() = 1
				End Using
			Catch ex As OdbcException
				' SQL errors log only the message and other failures log the whole exception;
				' neither one is rethrown, so the caller sees False.
				Logger.Log(Logger.LogLevel.Error,
							My.Resources.L_InsertReading_SQLERROR, ex.Message)
			Catch ex As Exception
				Logger.Log(Logger.LogLevel.Error,
							My.Resources.L_InsertReading_GeneralERROR, ex)
			End Try
		End If
		' This is also reached when the connection was not open, because b keeps its initial
		' False.
		If Not b Then
			If String.IsNullOrEmpty(_LogText) Then _LogText = String.Format("-Dec5BarCode: {0} -StationNum: {1}  -Scan_Date: {2} -Scan_Time: {3} -visualind: {4}",
						_DailyRecord.Bar_Code,
						_DailyRecord.StationNum.ToString(),
						_DailyRecord.Scan_Date.ToString(),
						_DailyRecord.Scan_Time,
						_DailyRecord.visualind)
			Logger.Log(Logger.LogLevel.Warning, _LogText)
			SaveDailyRecord(_DailyRecord, ScanStatus.Pending)
		End If
		Return b
	End Function

	''' <summary>
	''' Inserts a tagged reading carrying two bar codes; as above, the order of the Add calls must
	''' match the placeholders in InsertOpenReading.
	''' </summary>
	Private Function InsertTaggedScanRecord(ByVal _MSAccessConn As OdbcConnection, ByVal _DailyRecord As DailyRecord) As Boolean
		Dim b As Boolean = False
		Dim _LogText As String = String.Empty
		If _MSAccessConn.State = ConnectionState.Open Then
			Try
				Using _Command As OdbcCommand = _MSAccessConn.CreateCommand()
					_Command.CommandText = My.Resources.InsertOpenReading
					_Command.Parameters.Add(CreateParameter(My.Resources.P_Dec5BarCode,
															_DailyRecord.Bar_Code,
															OdbcType.Text,
															False))
					_Command.Parameters.Add(New OdbcParameter(My.Resources.P_StationNum, _DailyRecord.StationNum))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_BSDecBarCode,
															_DailyRecord.Bar_Code2,
															OdbcType.Text,
															False))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_OpenVisualInd,
															_DailyRecord.visualind,
															OdbcType.Int,
															False))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_OpenReadingDateTime,
															_DailyRecord.Scan_Date.Date,
															False))
					_Command.Parameters.Add(New OdbcParameter(My.Resources.P_RecordHash,
															_DailyRecord.ComputeHash()))
					' The archive column gets a fixed resource value, not a value from the record.
					_Command.Parameters.Add(CreateParameter(My.Resources.P_Archive,
															My.Resources.ArchiveValue,
															OdbcType.Text,
															False))
					_Command.Parameters.Add(CreateParameter(My.Resources.P_tag_id,
															_DailyRecord.tag_id,
															OdbcType.Text,
															False))
					b = _Command.ExecuteNonQuery() = 1
				End Using
			Catch ex As Exception
				' Unlike InsertScanRecord, this catches every failure, SQL errors included, under
				' one general message.
				Logger.Log(Logger.LogLevel.Error,
							My.Resources.L_InsertOpenReading_GeneralERROR, ex)
			End Try
		End If
		' This uses the same fallback as above, but the warning omits Bar_Code2 and tag_id.
		If Not b Then
			If String.IsNullOrEmpty(_LogText) Then _LogText = String.Format("-Dec5BarCode: {0} -StationNum: {1}  -Scan_Date: {2} -Scan_Time: {3} -visualind: {4}",
						_DailyRecord.Bar_Code,
						_DailyRecord.StationNum.ToString(),
						_DailyRecord.Scan_Date.ToString(),
						_DailyRecord.Scan_Time,
						_DailyRecord.visualind)
			Logger.Log(Logger.LogLevel.Warning, _LogText)
			SaveDailyRecord(_DailyRecord, ScanStatus.Pending)
		End If
		Return b
	End Function

End Class
End Namespace
