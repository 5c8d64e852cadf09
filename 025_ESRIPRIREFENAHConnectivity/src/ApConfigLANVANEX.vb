''' <summary>
''' The configuration of the connectivity tools: the ApConfig of 002 (help file, log, loaded
''' configuration) plus the state the tools share: the forms open now and the bridge tool's
''' Finish/Cancel flags.
''' </summary>
Public Class ApConfigLANVANEX
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig

    ''' <summary>Set by the Finish and Cancel commands; read by the bridge tool.</summary>
    Public Shared BOOL_BRIDGE_FINISH As Boolean
    Public Shared BOOL_BRIDGE_CANCEL As Boolean

    ''' <summary>The forms the tools open; Nothing when closed or cancelled.</summary>
    Public Shared FRM_HEPLIST As frmHEPList
    Public Shared FRM_HEPLAYERSLIST As frmHEPLayersList
    Public Shared FRM_HEP_EDITATTRIBUTES As frmEditAttributes
    Public Shared FRM_SUBELEM_EDITATTRIBUTES As frmEditAttributes
    Public Shared FRM_SNAP As frmSnap
    Public Shared FRM_HEID As frmHydraulicElementID
End Class
