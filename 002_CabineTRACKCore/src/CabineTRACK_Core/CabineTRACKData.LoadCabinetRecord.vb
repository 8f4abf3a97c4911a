' Reads one cabinet record from SQL Server through a stored procedure and copies its columns into
' a new CabinetRecord that is handed back through a ByRef argument. TryLoadRecord opens a
' connection built from the shared connection string and checks it with TestConnection. It then
' binds the client name and connection time from the LookupCriteria as the procedure's two
' parameters. Only the first row of the reader is used, and each column passes through a
' conversion helper whose fallback value comes from ResourceReader. The Boolean return value is
' itself read from resource flags, one before the query and one after a row is copied.
Imports System.Data.SqlClient
Imports Holders
Imports RenleTro

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

    ''' <summary>
    ''' Load the record that matches the lookup criteria
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <param name="record"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function TryLoadRecord(ByVal criteria As LookupCriteria, ByRef record As CabinetRecord) As Boolean

        ' The default outcome is a resource flag compared with zero; the caller receives it when
        ' the connection test fails or the procedure returns no row.
        Dim result As Boolean = ResourceReader.ReadInt(3832) <> 0

        ' The connection lives only for this call, and the reader's Using block is nested inside
        ' it, so the reader is disposed before the connection closes.
        Using tcon As New SqlConnection(ConnectionStrings.BuildSqlConnectionString())

            Dim loadRecordCommand As SqlCommand
            Dim returnReader As SqlDataReader

            Dim s As String = ""
            ' When the test does not succeed, the whole query is skipped, record is left exactly
            ' as the caller passed it, and the default result from above is returned. The string s
            ' is passed only to the test and is not read afterwards.
            If TestConnection(tcon, s) Then

                ' Create Command
                loadRecordCommand = tcon.CreateCommand()
                ' Prepare command for stored procedure
                DBUtil.SetSPName(loadRecordCommand, StringTable.DecodeString(28574))
                ' Set parameters 
                loadRecordCommand.Parameters.AddWithValue(StringTable.DecodeString(12195), criteria._clientName)
                ' Parameter names are resolved from the string table at run time, so they must
                ' match the stored procedure's declared parameters; the values come straight from
                ' the criteria's fields.
                loadRecordCommand.Parameters.AddWithValue(StringTable.DecodeString(13158), criteria._connectedAt)

                ' ExecuteReader is called without a CommandBehavior, so closing the connection is
                ' left to the outer Using.
                returnReader = loadRecordCommand.ExecuteReader()

                Using returnReader
                    ' Read is called once, so if the procedure yields several rows, only the first
                    ' is copied and the rest are ignored.
                    If returnReader.Read() Then
                        ' A new instance replaces whatever the caller passed in, so the caller
                        ' gets a fresh record only when a row was found.
                        record = New CabinetRecord
                        With record
                            ' Every field follows one shape: column name, the value read from the
                            ' reader, then a fallback or flag argument; keep that shape when
                            ' adding columns.
                            ._stationId = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10362)), "", ResourceReader.ReadInt(3836) <> 0)
                            ._textValue1 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10379)), "", ResourceReader.ReadInt(3840) <> 0)
                            ._textValue2 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10390)), "", ResourceReader.ReadInt(3844) <> 0)
                            ' Integer columns go through DBUtil.AsInt32 with a fallback integer
                            ' from the resource reader, instead of the empty-string-and-flag pair
                            ' used by text columns.
                            ._numberValue1 = DBUtil.AsInt32(returnReader(StringTable.DecodeString(10407)), ResourceReader.ReadInt(3848))
                            ._textValue3 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10418)), "", ResourceReader.ReadInt(3852) <> 0)
                            ._textValue4 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10439)), "", ResourceReader.ReadInt(3856) <> 0)
                            ._textValue5 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10454)), "", ResourceReader.ReadInt(3860) <> 0)
                            ._textValue6 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10463)), "", ResourceReader.ReadInt(3864) <> 0)
                            ._textValue7 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10474)), "", ResourceReader.ReadInt(3868) <> 0)
                            ._textValue8 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10489)), "", ResourceReader.ReadInt(3872) <> 0)
                            ._numberValue2 = DBUtil.AsInt32(returnReader(StringTable.DecodeString(10500)), ResourceReader.ReadInt(3876))
                            ' Coordinate and decimal columns convert with DBUtil.AsDouble and take
                            ' their fallback from ResourceReader.ReadDouble rather than ReadInt.
                            ._latitude = DBUtil.AsDouble(returnReader(StringTable.DecodeString(10517)), ResourceReader.ReadDouble(3880))
                            ._longitude = DBUtil.AsDouble(returnReader(StringTable.DecodeString(10536)), ResourceReader.ReadDouble(3888))
                            ._altitude = DBUtil.AsDouble(returnReader(StringTable.DecodeString(10555)), ResourceReader.ReadDouble(3896))
                            ._textValue9 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10568)), "", ResourceReader.ReadInt(3904) <> 0)
                            ._numberValue3 = DBUtil.AsInt32(returnReader(StringTable.DecodeString(10587)), ResourceReader.ReadInt(3908))
                            ._textValue10 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10604)), "", ResourceReader.ReadInt(3912) <> 0)
                            ._textValue11 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10645)), "", ResourceReader.ReadInt(3916) <> 0)
                            ._textValue12 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10660)), "", ResourceReader.ReadInt(3920) <> 0)
                            ._decimalValue1 = DBUtil.AsDouble(returnReader(StringTable.DecodeString(10689)), ResourceReader.ReadDouble(3924))
                            ._decimalValue2 = DBUtil.AsDouble(returnReader(StringTable.DecodeString(10710)), ResourceReader.ReadDouble(3932))
                            ._decimalValue3 = DBUtil.AsDouble(returnReader(StringTable.DecodeString(10733)), ResourceReader.ReadDouble(3940))
                            ._decimalValue4 = DBUtil.AsDouble(returnReader(StringTable.DecodeString(10756)), ResourceReader.ReadDouble(3948))
                            ._textValue13 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10781)), "", ResourceReader.ReadInt(3956) <> 0)
                            ._textValue14 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10816)), "", ResourceReader.ReadInt(3960) <> 0)
                            ._eventCode = DBUtil.AsInt32(returnReader(StringTable.DecodeString(10845)), ResourceReader.ReadInt(3964))
                            ' The transaction time is the only field whose fallback is a literal,
                            ' DateTime.MinValue, rather than a resource value; when
                            ' BaseUtil.DateOf falls back, that literal is what the record holds.
                            ._transactionTime = BaseUtil.DateOf(returnReader(StringTable.DecodeString(10862)), DateTime.MinValue)
                            ._cardNumber = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10881)), "", ResourceReader.ReadInt(3968) <> 0)
                            ._statusCode = DBUtil.AsInt32(returnReader(StringTable.DecodeString(10900)), ResourceReader.ReadInt(3972))
                            ._textValue15 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10933)), "", ResourceReader.ReadInt(3976) <> 0)
                            ._operatorName = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10944)), "", ResourceReader.ReadInt(3980) <> 0)
                            ._message = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10963)), "", ResourceReader.ReadInt(3984) <> 0)
                            ' The serial number converts the read value directly, without the
                            ' null handling and fallback argument every other field goes through.
                            ._serialNumber = Convert.ToInt64(returnReader(StringTable.DecodeString(29702)))
                            ._textValue16 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(10982)), "", ResourceReader.ReadInt(3988) <> 0)
                            ._textValue17 = NTypeManipulation.ToStringOrEmpty(returnReader(StringTable.DecodeString(11007)), "", ResourceReader.ReadInt(3992) <> 0)
                        End With
                        ' The result is reassigned only after every column has been copied. If any
                        ' conversion throws, the exception leaves the method before this line, the
                        ' Using blocks still dispose the reader and connection, and no Boolean is
                        ' returned.
                        result = ResourceReader.ReadInt(3996) <> 0
                    End If
                End Using 'using returnReader
            End If 'hasconnection
        End Using 'using tcon

        ' Example: a failed connection test or an empty result set both return the value derived
        ' from resource 3832, while a successfully copied row returns the value derived from
        ' resource 3996.
        Return result
    End Function
End Class
End Namespace
