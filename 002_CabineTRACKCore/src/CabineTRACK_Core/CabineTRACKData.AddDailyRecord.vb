#Region "Imports"

Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK.Omega
Imports Holders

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
        Dim strError As String = ""
        Dim logArgs As Object()
        Try
            ' The caller's command may still hold parameters from an earlier use. Clearing them
            ' first means only this record's values are sent and no parameter name is added twice.
            cmdAdd.Parameters.Clear()

            cmdAdd.CommandText = StringTable.DecodeString(13394)
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(12195), dayRec.Bar_Code, ResourceReader.ReadInt(2076), ResourceReader.ReadInt(2080) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15174), dayRec.ListNum, ResourceReader.ReadInt(2084), ResourceReader.ReadInt(2088) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15191), dayRec.KitchenNum, ResourceReader.ReadInt(2092), ResourceReader.ReadInt(2096) <> 0))
            cmdAdd.Parameters.Add(DefaultInstanceHolder94.Invoke(StringTable.DecodeString(15214), dayRec.LineNum))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15231), dayRec.Door_Style, ResourceReader.ReadInt(2100), ResourceReader.ReadInt(2104) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15252), dayRec.Profile, ResourceReader.ReadInt(2108), ResourceReader.ReadInt(2112) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15269), dayRec.Wood, ResourceReader.ReadInt(2116), ResourceReader.ReadInt(2120) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15280), dayRec.Stain, ResourceReader.ReadInt(2124), ResourceReader.ReadInt(2128) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15293), dayRec.Descrip, ResourceReader.ReadInt(2132), ResourceReader.ReadInt(2136) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15310), dayRec.Notes, ResourceReader.ReadInt(2140), ResourceReader.ReadInt(2144) <> 0))
            cmdAdd.Parameters.Add(DefaultInstanceHolder94.Invoke(StringTable.DecodeString(15323), dayRec.Quantity))
            cmdAdd.Parameters.Add(Sentinel53.Invoke(StringTable.DecodeString(15342), dayRec.Thck_Hght))
            cmdAdd.Parameters.Add(Sentinel53.Invoke(StringTable.DecodeString(15361), dayRec.Wdth_Dpth))
            cmdAdd.Parameters.Add(Sentinel53.Invoke(StringTable.DecodeString(15380), dayRec.Length))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15395), dayRec.Sort_Code, ResourceReader.ReadInt(2148), ResourceReader.ReadInt(2152) <> 0))
            cmdAdd.Parameters.Add(DefaultInstanceHolder94.Invoke(StringTable.DecodeString(15414), dayRec.Cab_Nmbr))
            ' Raised_Panel_Drawers goes through Holder117 before binding, unlike the other fields,
            ' which are passed as they are.
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15431), Holder117.Invoke(dayRec.Raised_Panel_Drawers), ResourceReader.ReadInt(2156), ResourceReader.ReadInt(2160) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15470), dayRec.Overlay, ResourceReader.ReadInt(2164), ResourceReader.ReadInt(2168) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15487), dayRec.Laminate_Color, ResourceReader.ReadInt(2172), ResourceReader.ReadInt(2176) <> 0))
            cmdAdd.Parameters.Add(Sentinel53.Invoke(StringTable.DecodeString(15516), dayRec.PanelWidth))
            cmdAdd.Parameters.Add(Sentinel53.Invoke(StringTable.DecodeString(15539), dayRec.PanelHeight))
            cmdAdd.Parameters.Add(Sentinel53.Invoke(StringTable.DecodeString(15564), dayRec.PanelWidth2))
            cmdAdd.Parameters.Add(Sentinel53.Invoke(StringTable.DecodeString(15589), dayRec.PanelHeight2))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15616), dayRec.Double_Panel_Code, ResourceReader.ReadInt(2180), ResourceReader.ReadInt(2184) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15649), dayRec.Bar_Code_LineNum, ResourceReader.ReadInt(2188), ResourceReader.ReadInt(2192) <> 0))
            cmdAdd.Parameters.Add(DefaultInstanceHolder94.Invoke(StringTable.DecodeString(13135), dayRec.StationNum))
            cmdAdd.Parameters.Add(Sentinel08.Invoke(StringTable.DecodeString(13158), dayRec.Scan_Date, ResourceReader.ReadInt(2196) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(13177), dayRec.Scan_Time, ResourceReader.ReadInt(2200), ResourceReader.ReadInt(2204) <> 0))
            cmdAdd.Parameters.Add(DefaultInstanceHolder94.Invoke(StringTable.DecodeString(15680), dayRec.Print_Precedence))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15713), dayRec.AR_SQ, ResourceReader.ReadInt(2208), ResourceReader.ReadInt(2212) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15724), dayRec.Bar_Code2, ResourceReader.ReadInt(2216), ResourceReader.ReadInt(2220) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15743), dayRec.visualind, ResourceReader.ReadInt(2224), ResourceReader.ReadInt(2228) <> 0))
            ' This parameter always gets a fixed value, never a field from dayRec.
            cmdAdd.Parameters.AddWithValue(StringTable.DecodeString(15764), ResourceReader.ReadInt(2232))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(15785), dayRec.sub2kitchenNum, ResourceReader.ReadInt(2236), ResourceReader.ReadInt(2240) <> 0))
            cmdAdd.Parameters.Add(InstanceHolder059.Invoke(StringTable.DecodeString(13217), dayRec.tag_id, ResourceReader.ReadInt(2244), ResourceReader.ReadInt(2248) <> 0))
            ' The insert succeeds only when the affected-row count equals the expected count. Zero
            ' rows or extra rows both count as failure.
            result = (cmdAdd.ExecuteNonQuery() = ResourceReader.ReadInt(2252))
        Catch exSql As Exception
            logArgs = New Object(ResourceReader.ReadInt(2260) - 1) {}
            logArgs(ResourceReader.ReadInt(2264)) = exSql
            BasilHolder.Invoke(CType(ResourceReader.ReadInt(2256), RenleTro.Logger.LogLevel), StringTable.DecodeString(15816), logArgs)
        End Try

        ' A failure is logged twice when an exception was thrown: once above with the exception,
        ' and again here with the scan details.
        If Not result Then
            ' strError is never assigned before this point, so the message is always built from
            ' the format string.
            If String.IsNullOrEmpty(strError) Then
                Dim strFormat As String = StringTable.DecodeString(13333)
                logArgs = New Object(ResourceReader.ReadInt(2268) - 1) {}
                logArgs(ResourceReader.ReadInt(2272)) = dayRec.Bar_Code
                logArgs(ResourceReader.ReadInt(2276)) = dayRec.StationNum.ToString()
                ' Scan_Date goes through InstanceHolder122 before logging, while Scan_Time is
                ' logged as stored.
                logArgs(ResourceReader.ReadInt(2280)) = InstanceHolder122.Invoke(dayRec.Scan_Date)
                logArgs(ResourceReader.ReadInt(2284)) = dayRec.Scan_Time
                logArgs(ResourceReader.ReadInt(2288)) = dayRec.visualind
                strError = String.Format(strFormat, logArgs)
            End If

            ' The message is already formatted, so an empty argument array is passed.
            BasilHolder.Invoke(CType(ResourceReader.ReadInt(2292), RenleTro.Logger.LogLevel), strError, New Object(ResourceReader.ReadInt(2296) - 1) {})
        End If

        Return result

    End Function
#End Region ' Station Scan History

#End Region ' Functions

End Class
End Namespace
