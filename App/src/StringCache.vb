''' <summary>
''' Keeps a lock object, created once after Bootstrap.X runs, beside an integer-keyed string
''' dictionary.
''' </summary>
Friend Module StringCache
    Private ReadOnly SyncRoot As Object
    Private Cache As Dictionary(Of Integer, String)

    Sub New()
        Bootstrap.X()
        SyncRoot = New Object()
    End Sub
End Module
