Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.PRIREFEN.ApFramework
' Members of ApUtilsGen that the parts call and no file defines: CreateFeatureLayerFromApLayer,
' the ApSubObjectType passed as GetDatasetByName's first argument, and HashtableGetString on an
' instance.
Partial Public Class ApUtilsGen

    Public Enum ApSubObjectType
        ESRI_DataElement = 0
    End Enum

    Public Function HashtableGetString(ByVal htParams As Hashtable, ByVal key As Object, Optional ByVal sDefault As String = "") As String
        Return ApConfigBasic.HashtableGetString(htParams, key, sDefault)
    End Function

    ''' <summary>
    ''' Opens the ApLayer's feature class (or table, for a table layer) in pWorkspace, creating it
    ''' from the ApLayer's fields, shape type, Z and M when it is missing, and sets pLayer (or
    ''' pTable) and pWorkSpace. Without a workspace the layer's TargetLocation is opened, or an
    ''' in-memory workspace when it has none. Returns False when nothing could be opened or created.
    ''' </summary>
    Public Function CreateFeatureLayerFromApLayer(ByVal pApLayer As ApLayer, Optional ByVal pWorkspace As IWorkspace = Nothing,
                                                  Optional ByVal OIDFldName As String = "OID", Optional ByVal ShpFldName As String = "SHAPE",
                                                  Optional ByVal pSpatialRef As ISpatialReference = Nothing,
                                                  Optional ByVal pCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing,
                                                  Optional ByVal pCLSEXT As ESRI.ArcGIS.esriSystem.UID = Nothing,
                                                  Optional ByVal pMap As IMap = Nothing, Optional ByVal ConfigKeyWord As String = "",
                                                  Optional ByVal GridSize As Double = 0, Optional ByVal bAddToMap As Boolean = False) As Boolean
        Try
            If pWorkspace Is Nothing Then
                If pApLayer.TargetLocation <> "" Then
                    pWorkspace = OpenVectorWorkSpace(pApLayer.TargetLocation, 0)
                Else
                    pWorkspace = CreateInMemoryWorkspace("ApLayers")
                End If
            End If
            Dim pFWS As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
            If pFWS Is Nothing Then Return False
            pApLayer.pWorkSpace = pWorkspace
            If pApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                pApLayer.pTable = GetpTableInWorkspace(pFWS, pApLayer.Name)
                If pApLayer.pTable Is Nothing Then pApLayer.pTable = CreatepTableWithApFields(pFWS, pApLayer.Name, pApLayer.Fields)
                Return pApLayer.pTable IsNot Nothing
            End If
            Dim pFC As IFeatureClass = GetpFeatureClassInWorkspace(pFWS, pApLayer.Name)
            If pFC Is Nothing Then
                Dim pFields As IFields = New Fields
                Dim pFieldsEdit As IFieldsEdit = CType(pFields, IFieldsEdit)
                If pApLayer.Fields IsNot Nothing Then
                    For Each oField As ApField In pApLayer.Fields.Values
                        pFieldsEdit.AddField(CreateField(IIf(oField.Name = "", oField.TagName, oField.Name), oField.FieldType, oField.AliasName, Nothing, True, oField.FieldWidth, oField.Decimals))
                    Next
                End If
                pFC = CreateWorkspaceFeatureClass2(pFWS, pApLayer.Name, pFields, pCLSID, pCLSEXT, pApLayer.ShapeType, pApLayer.FeatureType, ShpFldName, ConfigKeyWord, OIDFldName,
                                                   pSpatialRef, pApLayer.HasM = ApLayer.ApHas.E_Has, pApLayer.HasZ = ApLayer.ApHas.E_Has, GridSize)
                If pFC Is Nothing Then Return False
            End If
            Dim pFL As IFeatureLayer = New FeatureLayer
            pFL.FeatureClass = pFC
            pFL.Name = pApLayer.Name
            pApLayer.pLayer = pFL
            If bAddToMap AndAlso pMap IsNot Nothing Then pMap.AddLayer(pFL)
            Return True
        Catch ex As Exception
            ApConfigBasic.write2Log("ApUtilsGen.CreateFeatureLayerFromApLayer: " & ex.Message, False)
            Return False
        End Try
    End Function

End Class
End Namespace
