' Copies the schema of a feature class into a target workspace, creating a new empty feature class
' unless one with the target name already exists there. Options come from a parameter collection:
' a field translation list, the target name and a configuration keyword. The cloned field set is
' renamed, stripped of excluded fields and given an output spatial reference before creation. The
' ByRef flag tells the caller whether an existing class was reused or a new one was made.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display

Imports System.Data.OleDb

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools

Partial Public Class ApConfigImpact
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig

    ''' <summary>
    ''' Returns the existing target class unchanged, with no schema comparison; on any exception it
    ''' shows a message and returns whatever was assigned so far, usually Nothing.
    ''' </summary>
    Public Shared Function CopyFeatureClassRoot(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal pSpRefIn As ISpatialReference = Nothing, Optional ByVal OutputSpatialRef As ISpatialReference = Nothing) As IFeatureClass

        Dim pFeatureClassTo As IFeatureClass = Nothing
        Dim pFieldsOriginal As IFields
        Dim pTrnFields As TrnFields = Nothing
        Dim pTrnField As TrnField = Nothing
        Dim pClone As IClone
        Dim pFieldEdit As IFieldEdit2
        Dim pField As IField
        Dim i As Long
        Dim pFeatWorkspaceTo As IFeatureWorkspace
        Dim toName As String = ""
        Dim FDName As String
        Dim pFieldsClone As IFields
        Dim pFieldsCloneEdit As IFieldsEdit
        Dim pAPField As ApField
        Dim configKeyword As String = ""

        Try
            Dim pUtils As ApUtilsGen = ApConfigWork.apProgMgr.pUtils

            ' When dParams is Nothing, the target name falls back to the source alias and the
            ' configuration keyword stays empty.
            If Not dParams Is Nothing Then
                pTrnFields = dParams.GetValue("TRNFIELDS")
                If pSpRefIn Is Nothing Then
                    pSpRefIn = dParams.GetValue("SPATIALREF")
                End If
                toName = dParams.GetValueString("TONAME", "")
                FDName = dParams.GetValueString("FDNAME", "")

                configKeyword = dParams.GetValueString("CONFIGKEYWORD", "")

            End If

            ' For example, a source whose alias is Roads with no TONAME is looked up and created
            ' as Roads.
            If toName = "" Then toName = pFeatureClass.AliasName
            pFeatWorkspaceTo = pWorkspace

            pFeatureClassTo = pUtils.OpenFeatureClass(pWorkspace, toName)
            If pFeatureClassTo Is Nothing Then

                bExist = False

                ' The fields are cloned so that renaming below edits the copy and not the source
                ' class's own field set.
                pClone = pFeatureClass.Fields
                pFieldsOriginal = pClone.Clone
                'Rename copied fields
                If Not pTrnFields Is Nothing Then
                    For Each pTrnField In pTrnFields
                        ' FindField gives -1 for a name not present, so translation entries for
                        ' missing fields are skipped.
                        i = pFieldsOriginal.FindField(pTrnField.FromField)
                        If i >= 0 Then
                            pField = pFieldsOriginal.Field(CInt(i))
                            If pTrnField.FromField <> pTrnField.ToField Then
                                pFieldEdit = pField
                                pFieldEdit.AliasName = pTrnField.ToField
                                pFieldEdit.Name = pTrnField.ToField
                            End If
                        End If
                    Next
                End If

                pClone = pFieldsOriginal
                ' Exclusions are matched against the already renamed names, and each ApField gets
                ' its found index written back, -1 when absent.
                If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                    pFieldsClone = pClone.Clone
                    pFieldsCloneEdit = pFieldsClone

                    For Each pAPField In cExcludedFields.Values

                        pAPField.index = pFieldsClone.FindField(pAPField.Name)
                        If pAPField.index >= 0 Then
                            pField = pFieldsClone.Field(pAPField.index)
                            pFieldsCloneEdit.DeleteField(pField)
                        End If
                    Next
                End If

                ' Without exclusions the fields are still cloned, so pFieldsClone is always set
                ' before creation.
                If pFieldsClone Is Nothing Then
                    pFieldsClone = pClone.Clone
                    pFieldsCloneEdit = pFieldsClone
                End If

                If Not OutputSpatialRef Is Nothing Then
                    ' The shared ApConfigWork.i serves as the loop counter, so its value changes
                    ' as a side effect of this call.
                    For ApConfigWork.i = 0 To pFieldsClone.FieldCount - 1
                        pField = pFieldsClone.Field(ApConfigWork.i)
                        If pField.Type = esriFieldType.esriFieldTypeGeometry Then
                            pFieldEdit = pField
                            ' The geometry field takes the source shape field name, which must
                            ' match the name passed to CreateFeatureClass below.
                            pFieldEdit.Name = pFeatureClass.ShapeFieldName
                            If Not OutputSpatialRef Is Nothing Then
                                CType(pField.GeometryDef, IGeometryDefEdit).SpatialReference = OutputSpatialRef
                            End If
                        End If
                    Next

                End If

                bExist = False
                ' The new class reuses the source's class IDs, feature type and shape field name;
                ' a failure here throws into the handler below.
                pFeatureClassTo = pFeatWorkspaceTo.CreateFeatureClass(toName, pFieldsClone, pFeatureClass.CLSID, pFeatureClass.EXTCLSID, pFeatureClass.FeatureType, pFeatureClass.ShapeFieldName, configKeyword)

            Else
                bExist = True
            End If


        Catch ex As Exception
            ' Errors are reported in a message box and not rethrown, so callers must check the
            ' result for Nothing.
            MsgBox("CopyFeatureClassRoot: " & ex.ToString)
        End Try

        Return pFeatureClassTo

    End Function

End Class
