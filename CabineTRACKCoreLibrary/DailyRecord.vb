Namespace RenleTro.CabineTRACK.Omega

    ''' <summary>
    ''' One production line's daily record (a row of tDailyRecord), or an error reply.
    ''' </summary>
    <Serializable()>
    Public Class DailyRecord
        ''' <summary>
        ''' A new record leaves ErrCode at its default of 0, which is Success, so only the error
        ''' constructor marks a failure.
        ''' </summary>
        Public ErrCode As CabineTRACKData.ErrorCode
        Public ErrMsg As String
        Public Result As Integer
        Public Bar_Code, ListNum, KitchenNum, Door_Style, Profile, Wood, Stain, Descrip, Notes, Sort_Code As String
        Public Overlay, Laminate_Color, Double_Panel_Code, Bar_Code_LineNum, Scan_Time, AR_SQ, Bar_Code2 As String
        Public visualind, sub2kitchenNum, tag_id, f_option_01, f_option_02, f_option_03, f_option_04, f_option_05 As String
        Public f_option_06, f_option_07, f_option_08, f_option_09, f_option_10, f_option_11, f_option_12 As String
        Public f_option_13, f_option_14, f_option_15, f_option_16, f_option_17, f_option_18, f_option_19 As String
        Public f_option_20, f_option_21, f_option_22, f_option_23, f_note_01, f_note_02, f_note_03, f_note_04 As String
        Public f_note_05, f_note_06, item_class, cust_no, pinner_code, cart, section, position, assembly As String
        Public pnltype, pnlprf, railtype, stiletype, cab_seq, Prod_list, div, area, c_type, user_def5 As String
        Public LineNum, Quantity, Cab_Nmbr, StationNum, Print_Precedence, run_no, label_no, s_order, seq As Integer
        Public cartno, sectionno, slotno As Integer
        Public Thck_Hght, Wdth_Dpth, Length, PanelWidth, PanelHeight, PanelWidth2, PanelHeight2, stilelen, raillen As Double
        Public Raised_Panel_Drawers, comp_type, more_options, char900, orphan, clamp, R4upd, AppMoulding As Boolean
        Public Scan_Date, create_date As Date

        Public Sub New()
        End Sub

        Public Sub New(code As CabineTRACKData.ErrorCode, msg As String)
            ErrCode = code : ErrMsg = msg
        End Sub

        ''' <summary>
        ''' SHA-1 (Base64) of all the record's values, so a stored reading can be matched to its record.
        ''' </summary>
        Public Function ComputeHash() As String
            ' GetFields returns the public fields; Nothing converts to an empty string, and
            ' InvariantCulture makes numbers and dates format the same on every machine, e.g. a
            ' Length of 1.5 gives "1.5" and never "1,5".
            Dim values = GetType(DailyRecord).GetFields().Select(Function(f) Convert.ToString(f.GetValue(Me), Globalization.CultureInfo.InvariantCulture))
            Using sha = Security.Cryptography.SHA1.Create()
                ' The values are joined with |, UTF-8 encoded and hashed; the 20-byte SHA-1 digest
                ' becomes a 28-character Base64 string.
                Return Convert.ToBase64String(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(String.Join("|", values))))
            End Using
        End Function
    End Class

End Namespace
