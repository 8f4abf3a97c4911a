' Looks up one audit record through a stored procedure, filtered by the criteria's client name and
' connection time, and fills an AuditRecord from the first row returned. The connection string is
' built from shared settings, and TestConnection must succeed before any command runs. The reader
' and the connection are each disposed in a Finally block, whether or not a row is found. The
' returned flag and the numeric defaults come from resource reads rather than literals.
Imports System.Data.SqlClient
Imports RenleTro

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

    ''' <summary>
    ''' aRecord is assigned only when a row is read; otherwise the caller's variable keeps whatever
    ''' it held.
    ''' </summary>
    Friend Function TryGetRecord(ByVal aCriteria As LookupCriteria, ByRef aRecord As AuditRecord) As Boolean
        ' This starting value is what gets returned when the connection test fails or no row comes
        ' back.
        Dim mResult As Boolean = Holders.ResourceReader.ReadInt(3796) <> 0

        Dim mConn As New SqlConnection(Holders.ConnectionStrings.BuildSqlConnectionString())

        Try
            Dim mConnectionError As String = ""
            If Me.TestConnection(mConn, mConnectionError) Then
                Dim mCmd As SqlCommand = mConn.CreateCommand()
                DBUtil.SetSPName(mCmd, Holders.StringTable.DecodeString(28079))
                mCmd.Parameters.AddWithValue(Holders.StringTable.DecodeString(12195), aCriteria._clientName)
                Dim mParam As SqlParameter = mCmd.Parameters.AddWithValue(Holders.StringTable.DecodeString(16399), aCriteria._connectedAt)
                Dim mReader As SqlDataReader = mCmd.ExecuteReader()
                Try
                    ' Only the first row is used; any further rows are ignored.
                    If mReader.Read() Then
                        aRecord = New AuditRecord
                        With aRecord
                            ' Each text column passes an empty-string default plus a flag read
                            ' from resources.
                            ._stationId = NTypeManipulation.ToStringOrEmpty(mReader(Holders.StringTable.DecodeString(10362)), "", Holders.ResourceReader.ReadInt(3800) <> 0)
                            ._eventCode = DBUtil.AsInt32(mReader(Holders.StringTable.DecodeString(10845)), Holders.ResourceReader.ReadInt(3804))
                            ._operatorName = NTypeManipulation.ToStringOrEmpty(mReader(Holders.StringTable.DecodeString(10944)), "", Holders.ResourceReader.ReadInt(3808) <> 0)
                            ._message = NTypeManipulation.ToStringOrEmpty(mReader(Holders.StringTable.DecodeString(10963)), "", Holders.ResourceReader.ReadInt(3812) <> 0)
                            ' Date.MinValue is passed as the default for the logged time.
                            ._loggedAt = BaseUtil.DateOf(mReader(Holders.StringTable.DecodeString(28513)), Date.MinValue)
                            ._severity = DBUtil.AsInt32(mReader(Holders.StringTable.DecodeString(28536)), Holders.ResourceReader.ReadInt(3816))
                            ._source = NTypeManipulation.ToStringOrEmpty(mReader(Holders.StringTable.DecodeString(28559)), "", Holders.ResourceReader.ReadInt(3820) <> 0)
                            ._details = NTypeManipulation.ToStringOrEmpty(mReader(Holders.StringTable.DecodeString(11007)), "", Holders.ResourceReader.ReadInt(3824) <> 0)
                        End With
                        ' The result changes only after every field has been filled.
                        mResult = Holders.ResourceReader.ReadInt(3828) <> 0
                    End If
                Finally
                    If mReader IsNot Nothing Then
                        mReader.Dispose()
                    End If
                End Try
            End If
        Finally
            If mConn IsNot Nothing Then
                mConn.Dispose()
            End If
        End Try

        Return mResult
    End Function

End Class
End Namespace
