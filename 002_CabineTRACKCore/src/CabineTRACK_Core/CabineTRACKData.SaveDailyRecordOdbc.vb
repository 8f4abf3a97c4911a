' Saves one daily scan record through ODBC. The SQL text is looked up under the key
' "sqlAddDailyRecord", and every record field is bound as a parameter, built mostly by the class's
' CreateParameter helper. The save counts as successful only when the insert reports exactly one
' affected row. On any other outcome, the record's values are formatted into a readable line and
' logged, and the record is passed to the SaveDailyRecord overload with ScanStatus.Failed. The
' method returns False in that case.
Imports System.Data.Odbc
Imports RenleTro.Logger
Imports RenleTro

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements Global.RenleTro.CabineTRACK.Omega.ICabineTRACKData

#Region " Methods "
    ''' <summary>
    ''' Inserts one daily record and returns whether it counts as saved. When the connection is not
    ''' open, nothing is attempted, False is returned and the record is handed on as failed.
    ''' </summary>
    Private Function SaveDailyRecord(ByVal connection As System.Data.Odbc.OdbcConnection, ByVal record As RenleTro.CabineTRACK.Omega.DailyRecord) As Boolean
        ' Becomes True only through the row-count test after ExecuteNonQuery, so every path that
        ' skips or aborts the insert leaves it False.
        Dim SuccessReal As Boolean = False
        ' Starts empty and is filled only by the fallback below, so the fallback always builds the
        ' logged text here.
        Dim sqlStatement As String = ""
        ' Any state other than Open, such as Closed or Broken, skips the insert and goes straight
        ' to the fallback.
        If connection.State = ConnectionState.Open Then
            Try
                ' The command is created from this connection so that it runs on it, and the
                ' Finally block below disposes it.
                Dim command As OdbcCommand = connection.CreateCommand()
                Try
                    ' OdbcCommand binds parameters by position, not by name, so the Add calls must
                    ' follow the placeholder order of the looked-up SQL text.
                    command.CommandText = DetermineSQLData("sqlAddDailyRecord")
                    ' Text fields pass a length to CreateParameter (20 here, 75 for Notes, 255 for
                    ' tag_id), while numeric fields use the shorter overload.
                    command.Parameters.Add(CreateParameter("Bar_Code", record.Bar_Code, 20, True))
                    command.Parameters.Add(CreateParameter("ListNum", record.ListNum, 20, True))
                    command.Parameters.Add(CreateParameter("KitchenNum", record.KitchenNum, 20, True))
                    command.Parameters.Add(CreateParameter("LineNum", record.LineNum))
                    command.Parameters.Add(CreateParameter("Door_Style", record.Door_Style, 20, True))
                    command.Parameters.Add(CreateParameter("Profile", record.Profile, 20, True))
                    command.Parameters.Add(CreateParameter("Wood", record.Wood, 20, True))
                    command.Parameters.Add(CreateParameter("Stain", record.Stain, 20, True))
                    command.Parameters.Add(CreateParameter("Descrip", record.Descrip, 20, True))
                    command.Parameters.Add(CreateParameter("Notes", record.Notes, 75, True))
                    command.Parameters.Add(CreateParameter("Quantity", record.Quantity))
                    command.Parameters.Add(CreateParameter("Thck_Hght", record.Thck_Hght))
                    command.Parameters.Add(CreateParameter("Wdth_Dpth", record.Wdth_Dpth))
                    command.Parameters.Add(CreateParameter("Length", record.Length))
                    command.Parameters.Add(CreateParameter("Sort_Code", record.Sort_Code, 8, True))
                    command.Parameters.Add(CreateParameter("Cab_Nmbr", record.Cab_Nmbr))
                    ' Sent in its ConvertCBTF form, whereas the fallback log uses the plain
                    ' ToString of the same field, so the two can show different text.
                    command.Parameters.Add(CreateParameter("Raised_Panel_Drawers", ConvertCBTF(record.Raised_Panel_Drawers), 1, True))
                    command.Parameters.Add(CreateParameter("Overlay", record.Overlay, 4, True))
                    command.Parameters.Add(CreateParameter("Laminate_Color", record.Laminate_Color, 20, True))
                    command.Parameters.Add(CreateParameter("PanelWidth", record.PanelWidth))
                    command.Parameters.Add(CreateParameter("PanelHeight", record.PanelHeight))
                    command.Parameters.Add(CreateParameter("PanelWidth2", record.PanelWidth2))
                    command.Parameters.Add(CreateParameter("PanelHeight2", record.PanelHeight2))
                    command.Parameters.Add(CreateParameter("Double_Panel_Code", record.Double_Panel_Code, 3, True))
                    command.Parameters.Add(CreateParameter("Bar_Code_LineNum", record.Bar_Code_LineNum, 20, True))
                    command.Parameters.Add(CreateParameter("StationNum", record.StationNum))
                    ' Goes through the same ConvertDateYYYYDDMM conversion that the fallback log
                    ' uses, so the logged date matches the bound one.
                    command.Parameters.Add(CreateParameter("Scan_Date", ConvertDateYYYYDDMM(record.Scan_Date), True))
                    command.Parameters.Add(CreateParameter("Scan_Time", record.Scan_Time, 8, True))
                    command.Parameters.Add(CreateParameter("Print_Precedence", record.Print_Precedence))
                    command.Parameters.Add(CreateParameter("AR_SQ", record.AR_SQ, 20, True))
                    command.Parameters.Add(CreateParameter("Bar_Code2", record.Bar_Code2, 20, True))
                    command.Parameters.Add(CreateParameter("visualind", record.visualind, 20, True))
                    ' PO is always bound as the literal 0 through AddWithValue, and the logged
                    ' list also writes 0 at index 32.
                    command.Parameters.AddWithValue("PO", 0)
                    command.Parameters.Add(CreateParameter("sub2kitchenNum", record.sub2kitchenNum, 50, True))
                    command.Parameters.Add(CreateParameter("tag_id", record.tag_id, 255, True))
                    ' An insert that affects 0 rows, or more than 1 row, also counts as unsaved
                    ' and triggers the fallback.
                    SuccessReal = (command.ExecuteNonQuery() = 1)
                Finally
                    ' Runs before either Catch below, so the command is released even when
                    ' ExecuteNonQuery throws.
                    If (command IsNot Nothing) Then command.Dispose()
                End Try
            Catch ex As OdbcException
                ' SuccessReal keeps its starting value of False here, so an ODBC error is logged
                ' and reaches the fallback below.
                logger.Log(LogLevel.Info, "Error in sqlAddDailyRecord:{0}", ex)
                ' The code only pauses here when a debugger is attached; otherwise it carries on
                ' to the fallback.
                If Diagnostics.Debugger.IsAttached Then Diagnostics.Debugger.Break()
            Catch ex As Exception
                logger.Log(LogLevel.Info, "Error in sqlAddDailyRecord:{0}", ex)
                ' Other exceptions are also left as unsaved, so the fallback below runs for them
                ' too.
                SuccessReal = False
                If Diagnostics.Debugger.IsAttached Then Diagnostics.Debugger.Break()
            End Try
        End If
        ' Reached when the connection was not open, the insert failed, or it reported a row count
        ' other than 1.
        If Not SuccessReal Then
            If String.IsNullOrEmpty(sqlStatement) Then
                ' Holds 35 values whose positions must match the {0} to {34} indexes in the format
                ' string below. Adding a field means updating both in step.
                Dim paramList() As Object = {
                    record.Bar_Code,
                    record.ListNum,
                    record.KitchenNum,
                    record.LineNum,
                    record.Door_Style,
                    record.Profile,
                    record.Wood,
                    record.Stain,
                    record.Descrip,
                    record.Notes,
                    record.Quantity,
                    record.Thck_Hght,
                    record.Wdth_Dpth,
                    record.Length,
                    record.Sort_Code,
                    record.Cab_Nmbr,
                    record.Raised_Panel_Drawers.ToString(),
                    record.Overlay,
                    record.Laminate_Color,
                    record.PanelWidth,
                    record.PanelHeight,
                    record.PanelWidth2,
                    record.PanelHeight2,
                    record.Double_Panel_Code,
                    record.Bar_Code_LineNum,
                    record.StationNum,
                    ConvertDateYYYYDDMM(record.Scan_Date),
                    record.Scan_Time,
                    record.Print_Precedence,
                    record.AR_SQ,
                    record.Bar_Code2,
                    record.visualind,
                    0,
                    record.sub2kitchenNum,
                    record.tag_id
                }
                ' The prefix marks the logged line as a record that failed to save; the formatted
                ' part names each field next to its value.
                sqlStatement = "Unsaved daily record: " & RenleTro.StringExtensions.StringFormat("Bar_Code={0}, ListNum={1}, KitchenNum={2}, LineNum={3}, Door_Style={4}, Profile={5}, Wood={6}, Stain={7}, Descrip={8}, Notes={9}, Quantity={10}, Thck_Hght={11}, Wdth_Dpth={12}, Length={13}, Sort_Code={14}, Cab_Nmbr={15}, Raised_Panel_Drawers={16}, Overlay={17}, Laminate_Color={18}, PanelWidth={19}, PanelHeight={20}, PanelWidth2={21}, PanelHeight2={22}, Double_Panel_Code={23}, Bar_Code_LineNum={24}, StationNum={25}, Scan_Date={26}, Scan_Time={27}, Print_Precedence={28}, AR_SQ={29}, Bar_Code2={30}, visualind={31}, PO={32}, sub2kitchenNum={33}, tag_id={34}", paramList)
            End If
            ' Logged at Info level, the same level used for the exceptions above.
            logger.Log(LogLevel.Info, sqlStatement)
            ' The overload receives the record marked ScanStatus.Failed. Whatever it returns, this
            ' method still returns False.
            Dim result As Object = SaveDailyRecord(record, ScanStatus.Failed)
        End If
        ' True only when the parameterized insert affected exactly one row.
        Return SuccessReal
    End Function

#End Region

End Class
End Namespace
