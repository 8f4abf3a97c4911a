#Region "Imports"

Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK.Omega
Imports Holders
Imports RenleTro

#End Region ' Imports

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements ICabineTRACKData

#Region "Functions"

#Region "Station Scan History"

    ' Adds a Daily Station Scan Record to the database
    Private Function AddDailyRecordPrivate(ByVal cmdAdd As SqlCommand, ByVal dayRec As DailyRecord) As Boolean
        ' This starting value is what gets returned if the command throws before the row count is
        ' compared.
        Dim result As Boolean = ResourceReader.ReadInt(2072) <> 0
        ' Holds the finished text that the failure branch logs after the Try block.
        Dim strError As String = ""
        ' Reused for both log calls; each call allocates a new array, so no argument from the
        ' exception log carries over into the scan-details log.
        Dim logArgs As Object()
        ' A failure while building the parameters or running the command is caught below, so the
        ' method reports it through its Boolean result and the log instead of throwing.
        Try
            ' The caller's command may still hold parameters from an earlier use. Clearing them
            ' first means only this record's values are sent and no parameter name is added twice.
            cmdAdd.Parameters.Clear()

            ' The command text is set on every call, so one command can be reused for many
            ' records. This method never opens or closes the command's connection, which stays the
            ' caller's job.
            cmdAdd.CommandText = StringTable.DecodeString(13394)
            ' Each text field is bound as NVarChar with its own maximum size and nullability, both
            ' read from resource entries; a value longer than that size is cut to it when sent.
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(12195), SqlDbType.NVarChar, ResourceReader.ReadInt(2076)) With {.Value = dayRec.Bar_Code, .IsNullable = ResourceReader.ReadInt(2080) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15174), SqlDbType.NVarChar, ResourceReader.ReadInt(2084)) With {.Value = dayRec.ListNum, .IsNullable = ResourceReader.ReadInt(2088) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15191), SqlDbType.NVarChar, ResourceReader.ReadInt(2092)) With {.Value = dayRec.KitchenNum, .IsNullable = ResourceReader.ReadInt(2096) <> 0})
            ' Int, Float and DateTime parameters take no size; a Float parameter carries a .NET
            ' Double.
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15214), SqlDbType.Int) With {.Value = dayRec.LineNum})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15231), SqlDbType.NVarChar, ResourceReader.ReadInt(2100)) With {.Value = dayRec.Door_Style, .IsNullable = ResourceReader.ReadInt(2104) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15252), SqlDbType.NVarChar, ResourceReader.ReadInt(2108)) With {.Value = dayRec.Profile, .IsNullable = ResourceReader.ReadInt(2112) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15269), SqlDbType.NVarChar, ResourceReader.ReadInt(2116)) With {.Value = dayRec.Wood, .IsNullable = ResourceReader.ReadInt(2120) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15280), SqlDbType.NVarChar, ResourceReader.ReadInt(2124)) With {.Value = dayRec.Stain, .IsNullable = ResourceReader.ReadInt(2128) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15293), SqlDbType.NVarChar, ResourceReader.ReadInt(2132)) With {.Value = dayRec.Descrip, .IsNullable = ResourceReader.ReadInt(2136) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15310), SqlDbType.NVarChar, ResourceReader.ReadInt(2140)) With {.Value = dayRec.Notes, .IsNullable = ResourceReader.ReadInt(2144) <> 0})
            ' Quantity and Cab_Nmbr at 267 are bound as Int, while the dimensions at 263 to 265
            ' and the panel sizes at 273 to 276 are bound as Float.
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15323), SqlDbType.Int) With {.Value = dayRec.Quantity})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15342), SqlDbType.Float) With {.Value = dayRec.Thck_Hght})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15361), SqlDbType.Float) With {.Value = dayRec.Wdth_Dpth})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15380), SqlDbType.Float) With {.Value = dayRec.Length})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15395), SqlDbType.NVarChar, ResourceReader.ReadInt(2148)) With {.Value = dayRec.Sort_Code, .IsNullable = ResourceReader.ReadInt(2152) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15414), SqlDbType.Int) With {.Value = dayRec.Cab_Nmbr})
            ' Raised_Panel_Drawers is bound as its text, unlike the other fields, which are passed as
            ' they are.
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15431), SqlDbType.NVarChar, ResourceReader.ReadInt(2156)) With {.Value = dayRec.Raised_Panel_Drawers.ToString(), .IsNullable = ResourceReader.ReadInt(2160) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15470), SqlDbType.NVarChar, ResourceReader.ReadInt(2164)) With {.Value = dayRec.Overlay, .IsNullable = ResourceReader.ReadInt(2168) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15487), SqlDbType.NVarChar, ResourceReader.ReadInt(2172)) With {.Value = dayRec.Laminate_Color, .IsNullable = ResourceReader.ReadInt(2176) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15516), SqlDbType.Float) With {.Value = dayRec.PanelWidth})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15539), SqlDbType.Float) With {.Value = dayRec.PanelHeight})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15564), SqlDbType.Float) With {.Value = dayRec.PanelWidth2})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15589), SqlDbType.Float) With {.Value = dayRec.PanelHeight2})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15616), SqlDbType.NVarChar, ResourceReader.ReadInt(2180)) With {.Value = dayRec.Double_Panel_Code, .IsNullable = ResourceReader.ReadInt(2184) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15649), SqlDbType.NVarChar, ResourceReader.ReadInt(2188)) With {.Value = dayRec.Bar_Code_LineNum, .IsNullable = ResourceReader.ReadInt(2192) <> 0})
            ' The name entries used here and at 252, 280, 281 and 289 are also used by the audit
            ' commands, so editing one of those entries renames the parameter in both places.
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(13135), SqlDbType.Int) With {.Value = dayRec.StationNum})
            ' The scan date is bound as a DateTime value, but the scan time at 281 is bound as
            ' text with its own size.
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(13158), SqlDbType.DateTime) With {.Value = dayRec.Scan_Date, .IsNullable = ResourceReader.ReadInt(2196) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(13177), SqlDbType.NVarChar, ResourceReader.ReadInt(2200)) With {.Value = dayRec.Scan_Time, .IsNullable = ResourceReader.ReadInt(2204) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15680), SqlDbType.Int) With {.Value = dayRec.Print_Precedence})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15713), SqlDbType.NVarChar, ResourceReader.ReadInt(2208)) With {.Value = dayRec.AR_SQ, .IsNullable = ResourceReader.ReadInt(2212) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15724), SqlDbType.NVarChar, ResourceReader.ReadInt(2216)) With {.Value = dayRec.Bar_Code2, .IsNullable = ResourceReader.ReadInt(2220) <> 0})
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15743), SqlDbType.NVarChar, ResourceReader.ReadInt(2224)) With {.Value = dayRec.visualind, .IsNullable = ResourceReader.ReadInt(2228) <> 0})
            ' This parameter always gets a fixed value, never a field from dayRec.
            cmdAdd.Parameters.AddWithValue(StringTable.DecodeString(15764), ResourceReader.ReadInt(2232))
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(15785), SqlDbType.NVarChar, ResourceReader.ReadInt(2236)) With {.Value = dayRec.sub2kitchenNum, .IsNullable = ResourceReader.ReadInt(2240) <> 0})
            ' tag_id is the last parameter added; no code depends on the position of a named
            ' parameter in the collection.
            cmdAdd.Parameters.Add(New SqlParameter(StringTable.DecodeString(13217), SqlDbType.NVarChar, ResourceReader.ReadInt(2244)) With {.Value = dayRec.tag_id, .IsNullable = ResourceReader.ReadInt(2248) <> 0})
            ' The insert succeeds only when the affected-row count equals the expected count. Zero
            ' rows or extra rows both count as failure.
            result = (cmdAdd.ExecuteNonQuery() = ResourceReader.ReadInt(2252))
        Catch exSql As Exception
            ' The array length and the slot index both come from resource entries, and the
            ' exception object itself is placed in that slot.
            logArgs = New Object(ResourceReader.ReadInt(2260) - 1) {}
            logArgs(ResourceReader.ReadInt(2264)) = exSql
            ' The log level is an integer resource value cast to RenleTro.Logger.LogLevel; the
            ' format string is expanded with logArgs.
            Logger.Log(CType(ResourceReader.ReadInt(2256), RenleTro.Logger.LogLevel), StringTable.DecodeString(15816), logArgs)
        End Try

        ' A failure is logged twice when an exception was thrown: once above with the exception,
        ' and again here with the scan details.
        If Not result Then
            ' strError is never assigned before this point, so the message is always built from
            ' the format string.
            If String.IsNullOrEmpty(strError) Then
                ' The format gets five values below: the bar code, the station number, the date,
                ' the time and visualind. Each goes into the slot given by a resource index. This
                ' code is outside the Try, so a format that refers to a slot past the array's end
                ' throws FormatException and reaches the caller.
                Dim strFormat As String = StringTable.DecodeString(13333)
                logArgs = New Object(ResourceReader.ReadInt(2268) - 1) {}
                logArgs(ResourceReader.ReadInt(2272)) = dayRec.Bar_Code
                ' The station number is converted to text, so its layout in the message does not
                ' depend on a numeric format specifier in strFormat.
                logArgs(ResourceReader.ReadInt(2276)) = dayRec.StationNum.ToString()
                ' Scan_Date is logged as its short date text, while Scan_Time is logged as
                ' stored.
                logArgs(ResourceReader.ReadInt(2280)) = dayRec.Scan_Date.ToShortDateString()
                logArgs(ResourceReader.ReadInt(2284)) = dayRec.Scan_Time
                logArgs(ResourceReader.ReadInt(2288)) = dayRec.visualind
                ' Passing the Object array fills the placeholders from its elements in index
                ' order; a slot that was never assigned is formatted as empty text.
                strError = String.Format(strFormat, logArgs)
            End If

            ' The message is already formatted, so an empty argument array is passed.
            Logger.Log(CType(ResourceReader.ReadInt(2292), RenleTro.Logger.LogLevel), strError, New Object(ResourceReader.ReadInt(2296) - 1) {})
        End If

        ' The caller sees only success or failure; the exception and the scan details are reported
        ' only through the log.
        Return result

    End Function
#End Region ' Station Scan History

#End Region ' Functions

End Class
End Namespace
