' Posts one daily scan record through a stored procedure on a command supplied by the caller, and
' reports success as a Boolean. Parameters are cleared and rebuilt on each call, so the same
' command can serve record after record. Failures are logged rather than thrown.
Option Strict On
Option Explicit On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports RenleTro.CabineTRACK.Omega
Imports RenleTro

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData

    Implements ICabineTRACKData

#Region "DailyRecord Methods"
    ''' <summary>
    ''' Returns True only when the procedure reports at least one affected row. An exception or zero
    ''' rows yields False.
    ''' </summary>
    Private Function SaveDailyRecord(ByVal cmd As SqlCommand, ByVal dr As DailyRecord) As Boolean
        Const ssh_POSTCOUNTWRITE_STORED_PROCEDURE As String = "spPostCountWrite"
        Dim bAns As Boolean = False
        Dim strError As String = String.Empty

        Try
            '**************************
            ' * Setup SproC
            '**************************
            With cmd
                '*******************
                ' *Clear previous parameters
                '*******************
                .Parameters.Clear()

                ' * Setup stored proc command
                .CommandText = ssh_POSTCOUNTWRITE_STORED_PROCEDURE
                .CommandType = CommandType.StoredProcedure

                '*******************************
                ' * Setup parameters for proc
                '*******************************
                With .Parameters
                    ' * Input param for record area
                    .Add(cGetParameter("@StationRef", SqlDbType.BigInt, value:=dr.StationNum))
                    ' CInt turns True into -1 and False into 0, so each flag is nonzero only when
                    ' its tests hold. For example, a set Scan_Date with Scan_Time equal to Nothing
                    ' gives ConsolidateByBIN -1 and ConsolidateBinSequence 0.
                    .Add(cGetParameter("@ConsolidateByBIN", SqlDbType.Bit, value:=CInt(dr.Scan_Date <> Nothing)))
                    .Add(cGetParameter("@ConsolidateBinSequence", SqlDbType.Bit, value:=CInt(dr.Scan_Time <> Nothing AndAlso dr.Scan_Date <> Nothing)))
                    .Add(cGetParameter("@ConsolidateBySku", SqlDbType.Bit, value:=CInt(dr.visualind <> Nothing AndAlso dr.Scan_Date <> Nothing)))
                    .Add(cGetParameter("@ConsolidateByLot", SqlDbType.Bit, value:=CInt(dr.Bar_Code <> Nothing AndAlso dr.Scan_Date <> Nothing)))
                    .Add(cGetParameter("@ConsolidateByTagFlag", SqlDbType.Bit, value:=CInt(dr.tag_id <> Nothing)))
                End With ' * Parameters
            End With ' * Command

            '*******************************
            ' * Invoke stored procedure
            '*******************************
            bAns = (cmd.ExecuteNonQuery() > 0)

        Catch ex As Exception
            ' The exception is swallowed, leaving bAns False, so the failure message below is
            ' logged as well.
            Logger.Warn("Handled exception, aborting transaction.", ex)
        End Try

        If Not bAns Then
            If String.IsNullOrEmpty(strError) Then
                ' The message names the record's bar code, station, scan date, scan time and
                ' visualind to identify the failed record.
                strError = String.Format(GetRes(13333), dr.Bar_Code, dr.StationNum, dr.Scan_Date, dr.Scan_Time, dr.visualind)
            End If
            Logger.Warn(strError)
        End If

        Return bAns

    End Function

#End Region

End Class
End Namespace
