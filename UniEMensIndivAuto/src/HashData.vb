''' <summary>
''' DCBL's cache of what the service confirmed at Start: the hash list sent for each collection,
''' the checkpoint flags it answered and the sender's fiscal code.
''' </summary>
Public Class HashData

    Private _hashList As New Dictionary(Of String, WS_CC.HashInfo())

    ''' <summary>
    ''' Nothing after Clear, and when the service answers none: every checkpoint is then off.
    ''' </summary>
    Public Property Checkpoints As String

    Public Property CFPersonaMittente As String

    Public Sub Clear()
        _hashList.Clear()
        Checkpoints = Nothing
        CFPersonaMittente = Nothing
    End Sub

    ''' <summary>
    ''' Keeps the confirmed hash list of the collection and the checkpoints of the latest answer.
    ''' </summary>
    Public Sub SaveCollection(ByVal collezione As String, ByVal request As WS_CC.IntegritaControlliRequest, ByVal response As WS_CC.IntegritaControlliResponse)
        _hashList(collezione) = request.HashList
        Checkpoints = response.Checkpoints
    End Sub

    ''' <summary>
    ''' True when hashList holds exactly the files and hashes confirmed for the collection, in any
    ''' order (DCBL builds the list from a StringDictionary, whose order is not fixed).
    ''' </summary>
    Public Function CompareTo(ByVal collezione As String, ByVal hashList As WS_CC.HashInfo()) As Boolean
        Dim confermati As WS_CC.HashInfo() = Nothing
        If Not _hashList.TryGetValue(collezione, confermati) OrElse confermati.Length <> hashList.Length Then Return False
        Return hashList.All(Function(h) confermati.Any(Function(c) c.FileName = h.FileName AndAlso c.FileHash = h.FileHash))
    End Function

End Class
