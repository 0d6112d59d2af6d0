' Stand-in for the CAD host's constants: only the values that the parts name.
Namespace SolidWorks.Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    ''' <summary>Entity kinds of View.GetVisibleEntities2 and GetVisibleEntityCount2.</summary>
    Public Enum swViewEntityType_e
        swViewEntityType_Edge = 1
        swViewEntityType_Vertex = 2
        swViewEntityType_SilhouetteEdge = 4
    End Enum

    Public Enum swUserPreferenceToggle_e
        swSketchInference = 1
    End Enum
End Namespace
