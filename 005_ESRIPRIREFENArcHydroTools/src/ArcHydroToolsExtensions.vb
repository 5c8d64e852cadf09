' Written for this part: the shapes in which its commands call 001's ApLayers.Create and
' ApFields.Create (arguments left out in the middle), and members they call on 001's ApLayer and
' ApProgworkMgr that 001 does not have. Omitted arguments take the values of 001's shorter
' Create overloads. In a namespace of its own (imported by the project) so that its names rank
' below those the files import.
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace Extensions

Public Module ArcHydroToolsExtensions

    <Extension()>
    Public Function Create(ByVal cApLayers As ApLayers, ByVal TagName As String, Optional ByVal ForInput As Boolean = True,
                           Optional ByVal LayerType As ApLayer.ApLayerType = ApLayer.ApLayerType.FeatureLayer,
                           Optional ByVal CanCreate As ApLayer.ApLayerCreation = ApLayer.ApLayerCreation.E_CanCreateOrAppend,
                           Optional ByVal cApFields As ApFields = Nothing,
                           Optional ByVal ShapeType As esriGeometryType = esriGeometryType.esriGeometryPoint,
                           Optional ByVal FeatureType As esriFeatureType = esriFeatureType.esriFTSimple,
                           Optional ByVal AllowNull As Boolean = False, Optional ByVal Name As String = "",
                           Optional ByVal Desc As String = "", Optional ByVal AliasName As String = "") As ApLayer
        If Name = "" Then Name = TagName
        If Desc = "" Then Desc = Name
        If AliasName = "" Then AliasName = Name
        Return cApLayers.Create(TagName, ForInput, LayerType, CanCreate, cApFields, ShapeType, FeatureType, AllowNull, Name, Desc, AliasName)
    End Function

    <Extension()>
    Public Function Create(ByVal cApFields As ApFields, ByVal TagName As String,
                           Optional ByVal MustExist As ApField.ApFieldMustExist = ApField.ApFieldMustExist.E_NOT,
                           Optional ByVal FieldType As esriFieldType = esriFieldType.esriFieldTypeString,
                           Optional ByVal Name As String = "") As ApField
        Return cApFields.Create(TagName, MustExist, FieldType, If(Name = "", TagName, Name))
    End Function

    ''' <summary>Finds the layer of this ApLayer in the focus map: 0 and Found when it is there, 1 and NotFound when not.</summary>
    <Extension()>
    Public Function FindLayer(ByVal oApLayer As ApLayer, ByRef eStatus As ApLayer.ApFindStatus, ByVal pProgbar As ProgressBar) As Integer
        Dim pMgr As ApProgworkMgr = ApConfigWork.apProgMgr
        If pMgr IsNot Nothing AndAlso oApLayer.FindpLayerInMap(pMgr.pMap, pMgr.pUtils) Then
            eStatus = ApLayer.ApFindStatus.Found
            Return 0
        End If
        eStatus = ApLayer.ApFindStatus.NotFound
        Return 1
    End Function

    ''' <summary>The tag names of the layers the VELVATEC longest flow path asks for.</summary>
    Public Class ReqLayerNames
        Public RiverLayer As String = "RiverLayer"
        Public DEMLayer As String = "TerrainLayer"
        Public SubbasinLayer As String = "SubbasinLayer"
        Public HMSLinkLayer As String = "HMSLinkLayer"
        Public HMSNodeLayer As String = "HMSNodeLayer"
    End Class

    ''' <summary>The names of the fields the VELVATEC longest flow path asks the river layer for.</summary>
    Public Class RequiredFields
        Public IsHead As String = "IsHead"
        Public IsDone As String = "IsDone"
    End Class

    <Extension()>
    Public Function pReqLayerNames(ByVal pMgr As ApProgworkMgr) As ReqLayerNames
        Return New ReqLayerNames
    End Function

    <Extension()>
    Public Function pRequiredFields(ByVal pMgr As ApProgworkMgr) As RequiredFields
        Return New RequiredFields
    End Function
End Module

End Namespace
