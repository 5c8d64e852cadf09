' Written for the build: the parameter keys CmdIDTransfer hands the framework's layer form, as the framework's
' own key constants (the ones its GetApLayersByCollection reads).
Namespace ESRI.PRIREFEN.TimeSeriesMgr
Public Class ApConstants
    Public Const iDS_PARAM_CURRENTTOOL As ApConfigWork.ApKeyConstants = ApConfigWork.ApKeyConstants.E_Title
    Public Const iDS_PARAM_CURRENTTOOLINFO As ApConfigWork.ApKeyConstants = ApConfigWork.ApKeyConstants.E_HelpTopic
    Public Const iDS_PARAM_HELPFILENAME As ApConfigWork.ApKeyConstants = ApConfigWork.ApKeyConstants.E_HelpFileName
    Public Const iDS_PARAM_DIMENSION As ApConfigWork.ApKeyConstants = ApConfigWork.ApKeyConstants.E_nCols
    Public Const iDS_PARAM_INPUTLAYERNAME As ApConfigWork.ApKeyConstants = ApConfigWork.ApKeyConstants.E_MapName
    Public Const iDS_PARAM_CONFIG As ApConfigWork.ApKeyConstants = ApConfigWork.ApKeyConstants.E_ConfigNodeName
End Class
End Namespace
