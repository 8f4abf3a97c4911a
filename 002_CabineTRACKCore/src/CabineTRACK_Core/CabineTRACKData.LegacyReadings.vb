' The named strings of the legacy readings (CabineTRACKData.ScanRecords.vb): ODBC statement texts with positional markers,
' the parameter names in marker order, and the log texts.
Namespace My.Resources
    Friend Module LegacyReadings
        ''' <summary>
        ''' Each ? marker is bound by position, so parameters must be added in the column order of
        ''' the statement they fill; reordering columns here means reordering the code that adds
        ''' them.
        ''' </summary>
        Friend Const InsertReading As String = "INSERT INTO Reading (StationNum, ReadingDateTime, ReadingTimeUnits, VisualInd, tag_id, Dec5BarCode) VALUES (?, ?, ?, ?, ?, ?)"
        ''' <summary>
        ''' Its column order differs from the order of the names listed below.
        ''' </summary>
        Friend Const InsertOpenReading As String = "INSERT INTO OpenReading (Dec5BarCode, StationNum, BSDecBarCode, OpenVisualInd, OpenReadingDateTime, RecordHash, Archive, tag_id) VALUES (?, ?, ?, ?, ?, ?, ?, ?)"
        ''' <summary>
        ''' StationNum, tag_id and Dec5BarCode serve both statements, so renaming one changes both
        ''' inserts.
        ''' </summary>
        Friend Const P_StationNum As String = "StationNum"
        Friend Const P_ReadingDateTime As String = "ReadingDateTime"
        Friend Const P_ReadingTimeUnits As String = "ReadingTimeUnits"
        Friend Const P_VisualInd As String = "VisualInd"
        Friend Const P_tag_id As String = "tag_id"
        Friend Const P_Dec5BarCode As String = "Dec5BarCode"
        Friend Const P_BSDecBarCode As String = "BSDecBarCode"
        Friend Const P_OpenVisualInd As String = "OpenVisualInd"
        Friend Const P_OpenReadingDateTime As String = "OpenReadingDateTime"
        Friend Const P_RecordHash As String = "RecordHash"
        Friend Const P_Archive As String = "Archive"
        ''' <summary>
        ''' A column value, not a parameter name like the P_ constants.
        ''' </summary>
        Friend Const ArchiveValue As String = "N"
        ''' <summary>
        ''' Each log text has one {0} slot for String.Format.
        ''' </summary>
        Friend Const L_InsertReading_SQLERROR As String = "InsertReading: SQL error {0}"
        Friend Const L_InsertReading_GeneralERROR As String = "InsertReading: {0}"
        Friend Const L_InsertOpenReading_GeneralERROR As String = "InsertOpenReading: {0}"
    End Module
End Namespace
