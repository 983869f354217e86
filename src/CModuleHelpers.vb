''' <summary>
''' The hidden strings: s(id) stands for the text kept under the id. Those texts are not part of
''' this project, so s gives back the id's digits as text.
''' </summary>
Public Module CModuleHelpers
    Public Function s(ByVal id As Integer) As String
        Return CStr(id)
    End Function
End Module
