' Reads one daily record for an order number over a caller-supplied SQL Server or ODBC connection
' and maps its columns onto a DailyRecord. The order number is bound as parameter "po" for
' whichever provider the connection is, the caller's query runs through a data reader, and only
' the first row is mapped. Results come back in two parts: the Boolean tells whether the query
' ran, and the ByRef DailyRecord carries either the data or an error code with its description.
Imports RenleTro
Imports RenleTro.CabineTRACK.Omega
Imports System.Data.Odbc
Imports System.Data.SqlClient

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements ICabineTRACKData

#Region " Public Functions And Methods "
    ''' <summary>
    ''' The connection is used as given and never opened or closed here, so it must already be open.
    ''' sqlText must contain one placeholder written in the style of that connection's provider,
    ''' because only one parameter is ever bound.
    ''' </summary>
    Private Function ReadDailyRecord(ByVal con As IDbConnection, _
                                     ByVal sqlText As String, _
                                     ByVal ordnumber As String, ByRef _dailyrec As DailyRecord) As Boolean
        ' Starts the out value empty. Every later path replaces it, so the caller gets either data
        ' or an error record.
        _dailyrec = Nothing
        Dim ok As Boolean = False
        Try

            Using cmd As IDbCommand = con.CreateCommand()
                cmd.CommandText = sqlText

                ' A parameter is added only for SqlConnection and OdbcConnection. Any other
                ' IDbConnection runs sqlText with no parameter bound.
                If TypeOf con Is SqlConnection Then
                    cmd.Parameters.Add(DBCommon.CreateSqlParameter("po", ordnumber, SqlDbType.NVarChar, False))
                ElseIf TypeOf con Is OdbcConnection Then
                    cmd.Parameters.Add(DBCommon.CreateOdbcParameter("po", ordnumber, OdbcType.NVarChar, False))
                End If

                Using rd As IDataReader = cmd.ExecuteReader()
                    ' Set as soon as the reader opens, before any row is checked. A query that
                    ' finds no row therefore still returns True, and the caller must check the
                    ' record's error code to tell "not found" from success.
                    ok = True
                    ' Only the first row is mapped and any further rows are ignored, so the query
                    ' should select at most one row per order.
                    If rd.Read() Then
                        _dailyrec = New RenleTro.CabineTRACK.Omega.DailyRecord()
                        With _dailyrec
                            ' Columns are looked up by name. If a name is absent from the result
                            ' set, the lookup throws and control goes to the Catch block, and the
                            ' order is reported as an exception rather than as not found.
                            .Bar_Code = BaseUtil.StrOf(rd("bar_code"))
                            .ListNum = BaseUtil.StrOf(rd("listnum"))
                            .KitchenNum = BaseUtil.StrOf(rd("kitchennum"))
                            .LineNum = BaseUtil.NumberOf(rd("linenum"))
                            .Door_Style = BaseUtil.StrOf(rd("door_style"))
                            .Profile = BaseUtil.StrOf(rd("profile"))
                            .Wood = BaseUtil.StrOf(rd("wood"))
                            .Stain = BaseUtil.StrOf(rd("stain"))
                            .Descrip = BaseUtil.StrOf(rd("descrip"))
                            .Notes = BaseUtil.StrOf(rd("notes"))
                            .Quantity = BaseUtil.NumberOf(rd("quantity"))
                            .Thck_Hght = BaseUtil.DoubleOf(rd("thck_hght"))
                            .Wdth_Dpth = BaseUtil.DoubleOf(rd("wdth_dpth"))
                            .Length = BaseUtil.DoubleOf(rd("length"))
                            .Sort_Code = BaseUtil.StrOf(rd("sort_code"))
                            .Cab_Nmbr = BaseUtil.NumberOf(rd("cab_nmbr"))
                            ' CBool on text accepts "True"/"False" or numeric text, for example
                            ' "0" gives False and "1" gives True. An empty or other string throws
                            ' InvalidCastException and fails the whole read. The other flags use
                            ' BooleanOf instead.
                            .Raised_Panel_Drawers = CBool(BaseUtil.StrOf(rd("raised_panel_drawers")))
                            .Overlay = BaseUtil.StrOf(rd("overlay"))
                            .Laminate_Color = BaseUtil.StrOf(rd("Laminate_Color"))
                            .PanelWidth = BaseUtil.DoubleOf(rd("PanelWidth"))
                            .PanelHeight = BaseUtil.DoubleOf(rd("PanelHeight"))
                            .PanelWidth2 = BaseUtil.DoubleOf(rd("PanelWidth2"))
                            .PanelHeight2 = BaseUtil.DoubleOf(rd("PanelHeight2"))
                            .Double_Panel_Code = BaseUtil.StrOf(rd("Double_Panel_Code"))
                            .Bar_Code_LineNum = BaseUtil.StrOf(rd("Bar_Code_Linenum"))
                            .StationNum = BaseUtil.NumberOf(rd("station_num"))

                            ' The scan date and scan time are stored separately: the date goes
                            ' through DateOf with DateTime.MinValue as its second argument, and
                            ' the time stays as raw text.
                            .Scan_Date = BaseUtil.DateOf(rd("scan_date"), DateTime.MinValue)
                            .Scan_Time = BaseUtil.StrOf(rd("scan_time"))
                            .Print_Precedence = BaseUtil.NumberOf(rd("print_precedence"))
                            .AR_SQ = BaseUtil.StrOf(rd("ar_sq"))
                            .Bar_Code2 = BaseUtil.StrOf(rd("bar_code2"))
                            .visualind = BaseUtil.StrOf(rd("visualind"))
                            .sub2kitchenNum = BaseUtil.StrOf(rd("sub2kitchennum"))
                            .tag_id = BaseUtil.StrOf(rd("tag_id"))
                            .f_option_01 = BaseUtil.StrOf(rd("f_option_01"))
                            .f_option_02 = BaseUtil.StrOf(rd("f_option_02"))
                            .f_option_03 = BaseUtil.StrOf(rd("f_option_03"))
                            .f_option_04 = BaseUtil.StrOf(rd("f_option_04"))
                            .f_option_05 = BaseUtil.StrOf(rd("f_option_05"))
                            .f_option_06 = BaseUtil.StrOf(rd("f_option_06"))
                            .f_option_07 = BaseUtil.StrOf(rd("f_option_07"))
                            .f_option_08 = BaseUtil.StrOf(rd("f_option_08"))
                            .f_option_09 = BaseUtil.StrOf(rd("f_option_09"))
                            .f_option_10 = BaseUtil.StrOf(rd("f_option_10"))
                            .f_option_11 = BaseUtil.StrOf(rd("f_option_11"))
                            .f_option_12 = BaseUtil.StrOf(rd("f_option_12"))
                            .f_option_13 = BaseUtil.StrOf(rd("f_option_13"))
                            .f_option_14 = BaseUtil.StrOf(rd("f_option_14"))
                            .f_option_15 = BaseUtil.StrOf(rd("f_option_15"))
                            .f_option_16 = BaseUtil.StrOf(rd("f_option_16"))
                            .f_option_17 = BaseUtil.StrOf(rd("f_option_17"))
                            .f_option_18 = BaseUtil.StrOf(rd("f_option_18"))
                            .f_option_19 = BaseUtil.StrOf(rd("f_option_19"))
                            .f_option_20 = BaseUtil.StrOf(rd("f_option_20"))
                            .f_option_21 = BaseUtil.StrOf(rd("f_option_21"))
                            .f_option_22 = BaseUtil.StrOf(rd("f_option_22"))
                            .f_option_23 = BaseUtil.StrOf(rd("f_option_23"))
                            .f_note_01 = BaseUtil.StrOf(rd("f_note_01"))
                            .f_note_02 = BaseUtil.StrOf(rd("f_note_02"))
                            .f_note_03 = BaseUtil.StrOf(rd("f_note_03"))
                            .f_note_04 = BaseUtil.StrOf(rd("f_note_04"))
                            .f_note_05 = BaseUtil.StrOf(rd("f_note_05"))
                            .f_note_06 = BaseUtil.StrOf(rd("f_note_06"))
                            .item_class = BaseUtil.StrOf(rd("item_class"))
                            .cust_no = BaseUtil.StrOf(rd("cust_no"))
                            .run_no = BaseUtil.NumberOf(rd("run_no"))
                            .label_no = BaseUtil.NumberOf(rd("label_no"))
                            .s_order = BaseUtil.NumberOf(rd("s_order"))
                            .seq = BaseUtil.NumberOf(rd("seq"))
                            ' Same CBool conversion as raised_panel_drawers, so comp_type text
                            ' must also convert to Boolean or the read fails.
                            .comp_type = CBool(BaseUtil.StrOf(rd("comp_type")))
                            .more_options = BaseUtil.BooleanOf(rd("more_options"))
                            .pinner_code = BaseUtil.StrOf(rd("pinner_code"))
                            ' char900 also goes through CBool on text and has the same failure
                            ' rule.
                            .char900 = CBool(BaseUtil.StrOf(rd("char900")))
                            .cart = BaseUtil.StrOf(rd("cart"))
                            .section = BaseUtil.StrOf(rd("section"))
                            .position = BaseUtil.StrOf(rd("position"))
                            .orphan = BaseUtil.BooleanOf(rd("orphan"))
                            .create_date = BaseUtil.DateOf(rd("create_date"), DateTime.MinValue)
                            .assembly = BaseUtil.StrOf(rd("assembly"))
                            .pnltype = BaseUtil.StrOf(rd("pnltype"))
                            .pnlprf = BaseUtil.StrOf(rd("pnlprf"))
                            .railtype = BaseUtil.StrOf(rd("railtype"))
                            .stiletype = BaseUtil.StrOf(rd("stiletype"))
                            .clamp = BaseUtil.BooleanOf(rd("clamp"))
                            .stilelen = BaseUtil.DoubleOf(rd("stilelen"))
                            .raillen = BaseUtil.DoubleOf(rd("raillen"))
                            .cab_seq = BaseUtil.StrOf(rd("cab_seq"))
                            .Prod_list = BaseUtil.StrOf(rd("Prod_list"))
                            .div = BaseUtil.StrOf(rd("div"))
                            .area = BaseUtil.StrOf(rd("area"))
                            .c_type = BaseUtil.StrOf(rd("c_type"))
                            .cartno = BaseUtil.NumberOf(rd("cartno"))
                            .sectionno = BaseUtil.NumberOf(rd("sectionno"))
                            .slotno = BaseUtil.NumberOf(rd("slotno"))
                            .R4upd = BaseUtil.BooleanOf(rd("R4upd"))
                            ' This is the only StrOf call given an explicit second argument
                            ' (Nothing); every other string column uses the one-argument form.
                            .user_def5 = BaseUtil.StrOf(rd("user_def5"), Nothing)
                            .AppMoulding = BaseUtil.BooleanOf(rd("AppMoulding"))
                        End With
                    Else
                        ' No matching row: the out record is built with the order-not-found code
                        ' and the description looked up for that code, while ok stays True.
                        _dailyrec = New DailyRecord(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.GDO_ORDER_NOT_FOUND, RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorDescription(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.GDO_ORDER_NOT_FOUND))
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' The order number is logged with the exception, so failures can be traced to a
            ' specific order.
            Logger.Log(RenleTro.Logger.LogLevel.ERR, "{0}: ex={1}", ordnumber, ex)
            ' Replaces whatever was in the out value, including a record that was only partly
            ' filled when a column conversion threw. The caller never receives half-mapped data.
            _dailyrec = New DailyRecord(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.GDO_ORDER_EXCEPTION, RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorDescription(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.GDO_ORDER_EXCEPTION))

            ' False marks the exception path, so it can be told apart from the not-found case,
            ' which returns True.
            ok = False
        End Try
        ' Three outcomes: True with a filled record, True with a not-found error record, or False
        ' with an exception error record.
        Return ok
    End Function
#End Region
End Class
End Namespace
