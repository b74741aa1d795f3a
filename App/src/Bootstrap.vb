Friend Module Bootstrap
    ''' <summary>
    ''' Called by StringCache before anything else. It belongs to the machinery that hides the
    ''' program's strings, which is not part of this project, so it is left empty.
    ''' </summary>
    Friend Sub X()
    End Sub
End Module
