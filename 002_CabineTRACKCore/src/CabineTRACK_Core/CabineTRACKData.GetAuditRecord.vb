Imports System.Data.SqlClient

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

    Friend Function TryGetRecord(ByVal aCriteria As LookupCriteria, ByRef aRecord As AuditRecord) As Boolean
        Const kDebugNum As Integer = 3796
        ' Returned unchanged when the connection test fails or no row is read, so callers must not
        ' rely on aRecord unless this comes back set.
        Dim mResult As Boolean = Holders.ResourceReader.ReadInt(kDebugNum) <> 0

        Dim mConn As SqlConnection = Holders.InstanceHolder030.Apply(Holders.ConnectionStrings.BuildSqlConnectionString())

        Try
            Dim mSPName As String = ""
            If Me.TestConnection(mConn, mSPName) Then
                Dim mCmd As SqlCommand = Holders.InstanceHolder103.Invoke(mConn)
                Holders.Sentinel14.Invoke(mCmd, Holders.StringTable.DecodeString(28079))
                Holders.InstanceHolder0852.Invoke(Holders.InstanceHolder1122.Invoke(mCmd), Holders.StringTable.DecodeString(12195), aCriteria._clientName)
                Dim mParam As SqlParameter = Holders.InstanceHolder0852.Invoke(Holders.InstanceHolder1122.Invoke(mCmd), Holders.StringTable.DecodeString(16399), aCriteria._connectedAt)
                Dim mReader As SqlDataReader = Holders.SharedHolder134.Invoke(mCmd)
                ' Nested Try so the reader is released before the connection in the outer Finally,
                ' even if copying a column throws.
                Try
                    ' Only the first row is used. aRecord is assigned only inside this branch, so
                    ' on a miss the caller's existing value is left as it was.
                    If Holders.InstanceHolder017.Invoke(mReader) Then
                        aRecord = New AuditRecord
                        With aRecord
                            ' String columns fall back to "" and numeric ones to a configured
                            ' default, so the record never holds a missing value for these fields.
                            ._stationId = Holders.Holder145.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(10362))), "", Holders.ResourceReader.ReadInt(3800) <> 0)
                            ._eventCode = Holders.Holder103.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(10845))), Holders.ResourceReader.ReadInt(3804))
                            ._operatorName = Holders.Holder145.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(10944))), "", Holders.ResourceReader.ReadInt(3808) <> 0)
                            ._message = Holders.Holder145.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(10963))), "", Holders.ResourceReader.ReadInt(3812) <> 0)
                            ' A missing time becomes Date.MinValue; check for that rather than for
                            ' Nothing.
                            ._loggedAt = Holders.InstanceHolder078.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(28513))), Date.MinValue)
                            ._severity = Holders.Holder103.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(28536))), Holders.ResourceReader.ReadInt(3816))
                            ._source = Holders.Holder145.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(28559))), "", Holders.ResourceReader.ReadInt(3820) <> 0)
                            ._details = Holders.Holder145.Apply(Holders.InstanceHolder080.Apply(Holders.InstanceHolder035.Invoke(mReader, Holders.StringTable.DecodeString(11007))), "", Holders.ResourceReader.ReadInt(3824) <> 0)
                        End With
                        mResult = Holders.ResourceReader.ReadInt(3828) <> 0
                    End If
                Finally
                    If mReader IsNot Nothing Then
                        Holders.Holder054.Invoke(mReader)
                    End If
                End Try
            End If
        Finally
            ' Runs whether or not TestConnection succeeded, so the connection built above is
            ' always released.
            If mConn IsNot Nothing Then
                Holders.Holder054.Invoke(mConn)
            End If
        End Try

        Return mResult
    End Function

End Class
End Namespace
