Imports CabineTRACKCoreLibrary

''' <summary>
''' Station table access for the editor, through the UI's DBManager. Each call reads the table
''' again, so callers get a fresh list they may change.
''' </summary>
Public Module modStation

    Public Function GetStations(ByVal db As DBManager) As List(Of StationMaster)
        Return db.GetStationList()
    End Function

    Public Function UpdateStation(ByVal db As DBManager, ByVal stn As StationMaster) As Boolean
        Return db.UpdateStation(stn)
    End Function

    Public Function AddStation(ByVal db As DBManager, ByVal stn As StationMaster) As Boolean
        Return db.AddStation(stn)
    End Function

End Module
