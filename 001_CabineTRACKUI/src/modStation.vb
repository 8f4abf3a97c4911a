Imports CabineTRACKCoreLibrary

''' <summary>
''' The editor's station saves, through the UI's DBManager.
''' </summary>
Public Module modStation

    ''' <summary>
    ''' The editor's station carries its name, serial and keys only: the rest is taken from the stored
    ''' row of that name, so that the update changes that row alone and keeps its number, address and token.
    ''' </summary>
    Public Function UpdateStation(ByVal db As DBManager, ByVal stn As StationMaster) As Boolean
        Dim stored As StationMaster = db.GetStationList().Find(Function(s) s.Name = stn.Name)
        If stored Is Nothing Then Return False
        stn.StationNumber = stored.StationNumber
        stn.IPAddress = stored.IPAddress
        stn.CreationDate = stored.CreationDate
        ' The list reads a NULL token as "", which is written back as NULL.
        stn.AuthToken = If(stored.AuthToken = "", Nothing, stored.AuthToken)
        stn.AuthTimestamp = stored.AuthTimestamp
        Return db.UpdateStation(stn)
    End Function

    Public Function AddStation(ByVal db As DBManager, ByVal stn As StationMaster) As Boolean
        stn.CreationDate = Date.Now
        Return db.AddStation(stn)
    End Function

End Module
