''' <summary>
''' Maps a session's SessionID and SessionComputerID to the MPOSSessionID and MPOSSessionUDDID it
''' came from, with AlreadyExistInDB as a flag. NewMPOSSessionInfo only copies its arguments.
''' GetPOSSessionIDFromMPOSSessionID scans the list in order and returns the SessionID of the first
''' entry whose MPOSSessionID equals the argument, or 0 if none match. Its String argument is
''' converted to a number for that comparison. Callers cannot tell a stored SessionID of 0 from a
''' missing match.
''' </summary>
Friend Class DataFromMPOS_SessionInfo
    Public SessionID As Integer
    Public SessionComputerID As Integer
    Public MPOSSessionID As Integer
    Public MPOSSessionUDDID As String
    Public AlreadyExistInDB As Boolean

    Public Shared Function NewMPOSSessionInfo(ByVal sessionID As Integer, _
                                              ByVal sessionComputerID As Integer, _
                                              ByVal MPOSSessionID As Integer, _
                                              ByVal MPOSSessionUDDID As String, _
                                              ByVal existInDB As Boolean) As DataFromMPOS_SessionInfo
        Dim sessionNewInfo As DataFromMPOS_SessionInfo = New DataFromMPOS_SessionInfo()
        sessionNewInfo.SessionID = sessionID
        sessionNewInfo.SessionComputerID = sessionComputerID
        sessionNewInfo.MPOSSessionID = MPOSSessionID
        sessionNewInfo.MPOSSessionUDDID = MPOSSessionUDDID
        sessionNewInfo.AlreadyExistInDB = existInDB
        Return sessionNewInfo
    End Function

    Public Shared Function GetPOSSessionIDFromMPOSSessionID(ByVal sessionList As List(Of DataFromMPOS_SessionInfo), ByVal mposSessionID As String) As Integer
        Dim returnID As Integer = 0
        For Each sessionInfo As DataFromMPOS_SessionInfo In sessionList
            If sessionInfo.MPOSSessionID = mposSessionID Then
                returnID = sessionInfo.SessionID
                Exit For
            End If
        Next
        Return returnID
    End Function
End Class
