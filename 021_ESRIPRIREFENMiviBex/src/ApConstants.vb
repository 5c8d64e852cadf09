' Written for the build: the part's constants named by its callers (the positions of the framework's layer
' lookup result, and the error code of a quiet end), which are not in the tree.
Public Module ApConstants
    ''' <summary>Item 0 of the collection GetApLayersByCollection returns holds the layers.</summary>
    Public Const eApLayers As Integer = 0
    ''' <summary>Item 1 holds the ApError.</summary>
    Public Const eErrorObject As Integer = 1

    Public Enum ErrorConstants
        ''' <summary>The message of the framework's error when the user cancelled: the caller ends quietly.</summary>
        eNoErrorFound = 20000
    End Enum
End Module
