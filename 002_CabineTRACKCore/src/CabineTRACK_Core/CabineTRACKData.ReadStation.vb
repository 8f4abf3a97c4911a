' Reads one station record through a caller-supplied query and a single integer parameter, copying
' the columns of the first returned row into a new Station passed back by reference. The parameter
' name comes from a shared constant, and columns are picked by FN_Station members and read through
' the getCstring, getCbool and getCdate helpers. When no row comes back, or anything throws, the
' out value is instead an error Station built by ErrorStation. Exceptions are also logged under
' this file's name.
Imports System.Security.Cryptography
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports RenleTro.CabineTRACK.Omega
Imports RenleTro.Logger
Imports RenleTro

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements ICabineTRACKData

    ''' <summary>
    ''' Reads a Station using the given where clause.
    ''' </summary>
    ''' <param name="cn">The connection.</param>
    ''' <param name="wherestring">The where clause of the query.</param>
    ''' <param name="eq">The value passed as the query parameter.</param>
    ''' <param name="s">The Station that was read.</param>
    ''' <returns>The read status.</returns>
    Private Function ReadStation(cn As IDbConnection, wherestring As String, eq As Integer, ByRef s As Station) As Boolean
        ' Clears the ByRef result first so the caller never keeps its own earlier Station; every
        ' later path then assigns s again.
        s = Nothing
        Dim ok = CabineTRACK_Host.Record_Found

        Try
            Using cm As IDbCommand = cn.CreateCommand()
                ' The caller's string becomes the whole command text, not a clause appended to a
                ' fixed SELECT, so it must be a complete query that refers to
                ' DBQUERY_READ_STATION_PARAMETER.
                cm.CommandText = wherestring
                ' Only SQL Server and ODBC connections get the parameter, built with the
                ' provider's own parameter type; with any other connection the command runs with
                ' no parameters.
                If TypeOf cn Is SqlConnection Then
                    cm.Parameters.Add(New SqlParameter(DBQUERY_READ_STATION_PARAMETER, eq))

                ElseIf TypeOf cn Is OdbcConnection Then
                    cm.Parameters.Add(New OdbcParameter(DBQUERY_READ_STATION_PARAMETER, eq))

                End If

                Using r As IDataReader = cm.ExecuteReader()
                    ' Once the reader opens, the status becomes Processing and stays so whether or
                    ' not a row is found, so callers tell a hit from a miss by the Station
                    ' returned in s.
                    ok = CabineTRACK_Host.Processing
                    ' Only the first row is read; any further rows the query matches are ignored.
                    If (r.Read()) Then
                        s = New Station

                        With s
                            ' Numeric columns are read as text and converted with CInt, so text
                            ' that is not a number throws InvalidCastException and lands in the
                            ' catch, yielding the Unknown error Station instead of a partly filled
                            ' one.
                            .StationNum = CInt(getCstring(r, FN_Station.Num))
                            .Name = getCstring(r, FN_Station.Name)
                            .active = getCbool(r, FN_Station.act)
                            .toHistory = getCbool(r, FN_Station.his)
                            .misc_log1 = getCbool(r, FN_Station.Mlog1)
                            .misc_log2 = getCbool(r, FN_Station.Mlog2)
                            .misc_char1 = getCstring(r, FN_Station.Mchar1)
                            .misc_char2 = getCstring(r, FN_Station.Mchar2)
                            .misc_int1 = CInt(getCstring(r, FN_Station.Mint1))
                            .misc_int2 = CInt(getCstring(r, FN_Station.Mint2))
                            .warehouse = getCstring(r, FN_Station.ware_house)
                            .Location = getCstring(r, FN_Station.Location)
                            .DisplayList_01 = getCstring(r, FN_Station.listItem01)
                            .DisplayList_02 = getCstring(r, FN_Station.listItem02)
                            .DisplayList_03 = getCstring(r, FN_Station.listItem03)
                            .DisplayList_04 = getCstring(r, FN_Station.listItem04)
                            .DisplayList_05 = getCstring(r, FN_Station.listItem05)
                            .DisplayList_06 = getCstring(r, FN_Station.listItem06)
                            .DisplayList_07 = getCstring(r, FN_Station.listItem07)
                            .DisplayList_08 = getCstring(r, FN_Station.listItem08)
                            .DisplayList_09 = getCstring(r, FN_Station.listItem09)
                            .DisplayList_10 = getCstring(r, FN_Station.listItem10)
                            .DisplayList_11 = getCstring(r, FN_Station.listItem11)
                            .DisplayList_12 = getCstring(r, FN_Station.listItem12)
                            .DisplayList_13 = getCstring(r, FN_Station.listItem13)
                            .DisplayList_14 = getCstring(r, FN_Station.listItem14)
                            .DisplayList_15 = getCstring(r, FN_Station.listItem15)
                            .DisplayList_16 = getCstring(r, FN_Station.listItem16)
                            .DisplayList_17 = getCstring(r, FN_Station.listItem17)
                            .DisplayList_18 = getCstring(r, FN_Station.listItem18)
                            .DisplayList_19 = getCstring(r, FN_Station.listItem19)
                            .DisplayList_20 = getCstring(r, FN_Station.listItem20)
                            .WaitMsg = getCstring(r, FN_Station.WaitMsg)
                            .CreateBy = getCstring(r, FN_Station.createby)
                            .CreateDate = getCdate(r, FN_Station.createdate)
                            .CreateTime = CInt(getCstring(r, FN_Station.createtime))
                            .ModifyBy = getCstring(r, FN_Station.modifyby)
                            .ModifyDate = getCdate(r, FN_Station.modifydate)
                            .ModifyTime = CInt(getCstring(r, FN_Station.modifytime))
                            .remake = getCbool(r, FN_Station.remake)
                            .rework = getCbool(r, FN_Station.rework)
                            .Associate = getCbool(r, FN_Station.Associate)
                            ' char900 is read as text and converted with CBool, so it must hold a
                            ' Boolean word such as True or a number, where zero gives False and
                            ' any other number True; other text throws into the catch.
                            .char900 = CBool(getCstring(r, FN_Station.char900))
                            .BarCode = getCstring(r, FN_Station.barcode)
                            .reject = getCbool(r, FN_Station.reject)
                            .misc_log3 = getCbool(r, FN_Station.Mlog3)
                            .stn_prt = getCstring(r, FN_Station.stn_prt_name)
                            .lbl_01 = getCstring(r, FN_Station.lbl_01)
                            .lbl_02 = getCstring(r, FN_Station.lbl_02)
                            .lbl_03 = getCstring(r, FN_Station.lbl_03)
                            .lbl_04 = getCstring(r, FN_Station.lbl_04)
                            .lbl_05 = getCstring(r, FN_Station.lbl_05)
                            .lbl_06 = getCstring(r, FN_Station.lbl_06)
                            .lbl_07 = getCstring(r, FN_Station.lbl_07)
                            .lbl_08 = getCstring(r, FN_Station.lbl_08)
                            .lbl_09 = getCstring(r, FN_Station.lbl_09)
                            .lbl_10 = getCstring(r, FN_Station.lbl_10)
                            .lbl_11 = getCstring(r, FN_Station.lbl_11)
                            .lbl_12 = getCstring(r, FN_Station.lbl_12)
                        End With
                    Else
                        ' With no matching row, s carries an error Station marked No_Record_Found
                        ' rather than Nothing.
                        s = ErrorStation(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.No_Record_Found, Constants.FileName)
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, from creating the command through converting a field, replaces s with
            ' an error Station marked Unknown, discarding a Station filled up to the failing
            ' column.
            s = ErrorStation(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.Unknown, Constants.FileName)
            ok = CabineTRACK_Host.Unknow_Return
            ' Logs the exception with this file and method name; it is not rethrown, so the caller
            ' sees only the status and the error Station.
            Logger.Add(ex, Constants.FileName, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
        Return ok
    End Function

End Class
End Namespace
