Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports System.IO
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports Microsoft.Office.Interop
Imports atcUtility

Partial Public Class ApConfigWSHP
    Inherits ApConfig
    Public Const K_POINT As String = "POINT"
    ''' <summary>
    ''' Sets hydro ID for newly created feature classes.
    ''' This function uses the unique ID manager extension of the editor.
    ''' </summary>
    ''' <param name="pRow">Feature to be updated</param>
    ''' <param name="pTable">Parent table or feature class of the feature update</param>
    ''' <param name="pApp">Arc map application</param>
    ''' <param name="UniqueIDFld">Name of the field that stores UniqueID</param>
    ''' <param name="bOverwrite">If true, it overwrites the existing uniqueID. If false and the feature already has a unique ID, it returns that ID without changing the feature</param>
    ''' <returns>Unique ID</returns>
    Public Shared Function SetHydroIDWithEditor(ByVal pRow As IRow, ByVal pTable As ITable, Optional ByVal pApp As IApplication = Nothing, Optional ByVal UniqueIDFld As String = "HYDROID", Optional ByVal bOverwrite As Boolean = True) As Long
        'get application from argument or from the running application
        On Error GoTo E_Error
        If pApp Is Nothing Then pApp = New AppRef
        If Trim(UniqueIDFld) = "" Then UniqueIDFld = "HYDROID"
        Dim fieldIndex As Long = pRow.Fields.FindField(UniqueIDFld)
        If fieldIndex < 0 Then Return 0
        Dim uidEditor As New UIDClass
        uidEditor.Value = "esriEditor.Editor"

        Dim pEditor As ESRI.ArcGIS.Editor.IEditor = pApp.FindExtensionByCLSID(uidEditor)

        Dim uidUniqueMgr As New UIDClass
        uidUniqueMgr.Value = "ApUniqueIDMgrExt.UniqueIdMgr"
        ' Late-bound object, so UniqueIDServer is resolved only at run time.
        Dim pUniqueIDMgr As Object = pEditor.FindExtension(uidUniqueMgr) 'apUnique
        If pUniqueIDMgr Is Nothing Then Return 0
        Dim lngMgrHydroID As String
        If Not bOverwrite Then
            ' Concatenating with "" turns a null or DBNull field value into "", so a row with no
            ' stored ID is given a new one.
            lngMgrHydroID = "" & pRow.Value(fieldIndex)
        Else
            lngMgrHydroID = ""
        End If
        ' An empty value gets a new ID. A numeric value is returned as it is. Any other text
        ' returns 0 and leaves the row unchanged.
        If lngMgrHydroID = "" Then
            ' pTable must also implement IDataset. Its name is the key for the ID request.
            Dim pDataset As IDataset = pTable
            Dim newHydroID As Long = pUniqueIDMgr.UniqueIDServer.GetUniqueID(pDataset.Name, pTable)
            pRow.Value(fieldIndex) = newHydroID
            pRow.Store()
            Return newHydroID
        ElseIf IsNumeric(lngMgrHydroID) Then
            Return CLng(lngMgrHydroID)
        Else
            Return 0
        End If
' A runtime error, for example when the editor extension is not found and pEditor is Nothing,
' returns -9999. This keeps it distinct from the 0 returned for a missing field, a missing manager
' or a non-numeric ID.
E_Error:
        Return -9999
    End Function


    ''' <summary>
    ''' Sets hydro ID for newly created feature classes.
    ''' </summary>
    ''' <param name="pRow">Feature to be updated</param>
    ''' <param name="pTable">Parent table or feature class of the feature update</param>
    ''' <param name="pApp">Arc map application</param>
    ''' <param name="UniqueIDFld">Name of the field that stores UniqueID</param>
    ''' <param name="bOverwrite">If true, it overwrites the existing uniqueID. If false and the feature already has a unique ID, it returns that ID without changing the feature</param>
    ''' <returns>Unique ID</returns>
    Public Shared Function SetHydroID(ByVal pRow As IRow, ByVal pTable As ITable, Optional ByVal pApp As IApplication = Nothing, Optional ByVal UniqueIDFld As String = "HYDROID", Optional ByVal bOverwrite As Boolean = True) As Long
        Dim apUniqueidGen As ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen
        Dim mfieldIndex As Long
        ' Returns -1 when the field is missing, when the existing value is not numeric, or when
        ' any exception is swallowed below. This differs from SetHydroIDWithEditor, which returns
        ' 0 or -9999.
        Dim uniqueID As Long = -1
        Try
            If Trim(UniqueIDFld) = "" Then UniqueIDFld = "HYDROID"
            mfieldIndex = pRow.Fields.FindField(UniqueIDFld)
            If mfieldIndex >= 0 Then

                ' The generator is a local variable, so a new one is created on every call.
                If apUniqueidGen Is Nothing Then apUniqueidGen = New ApUniqueIDMgr.ApUIDGen

                If Not apUniqueidGen Is Nothing Then

                    Dim lngMgrHydroID As String
                    If Not bOverwrite Then
                        lngMgrHydroID = "" & pRow.Value(mfieldIndex)
                    Else
                        lngMgrHydroID = ""
                    End If
                    If lngMgrHydroID = "" Then
                        Dim dataset1 As IDataset = pTable
                        uniqueID = CLng(apUniqueidGen.GetUniqueID(dataset1.Name, UniqueIDFld, pTable, 1, "", ""))

                        pRow.Value(mfieldIndex) = uniqueID
                        pRow.Store()
                    ElseIf IsNumeric(lngMgrHydroID) Then
                        uniqueID = CLng(lngMgrHydroID)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return uniqueID
    End Function

    ''' <summary>
    ''' Creates feature class by executing the gp tool "Create Feature Class"
    ''' </summary>
    ''' <param name="path">File path. Folder or geodatabase path that contains the feature class</param>
    ''' <param name="layerName">Layer( featureclass) name</param>
    ''' <param name="geomType">Geometry type of the feature class. 
    ''' </param>
    ''' <param name="exMessage">GP messages returned by the function. Contains exception message if exception occurs </param>
    ''' <param name="templateName">Template name</param>
    ''' <param name="hasZ">Has Z string. Enabled or Disabled as per gp documentation</param>
    ''' <param name="hasM">Has M string. Enabled or Disabled as per gp documentation</param>
    ''' <param name="spatialRef">Spatial Reference of the feature class parent geodatabase.
    ''' Leave empty to take the reference of the geodatabase</param>
    ''' <param name="addtoMap">If true, then the feature class is added to the current map. Otherwise, not added</param>
    ''' <returns>Feature class</returns>
    Public Shared Function CreateFeatureClassGP(ByVal path As String, _
                                              ByVal layerName As String, _
                                              ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType, _
                                              ByRef exMessage As String, _
                                             Optional ByVal templateName As String = "", _
                                             Optional ByVal hasZ As String = "", _
                                             Optional ByVal hasM As String = "", _
                                             Optional ByVal spatialRef As ISpatialReference = Nothing, _
                                             Optional ByVal addtoMap As Boolean = False) As IFeatureClass
        Dim gpU As ESRI.ArcGIS.Geoprocessing.GPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        Try
            ' exMessage set here is overwritten after the tool runs.
            Dim gtype As String = ReturnGeometryTypeString(geomType, exMessage)
            Dim paramList As IVariantArray = New VarArray
            paramList.Add(path)
            paramList.Add(layerName)
            paramList.Add(gtype)
            paramList.Add(templateName)
            ' The tool takes its parameters by position, and it expects has_m before has_z, so
            ' hasM is added first. Swapping these two lines would swap the meaning of the Z and M
            ' flags.
            paramList.Add(hasM)
            paramList.Add(hasZ)
            paramList.Add(spatialRef)
            Dim gp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            ' Keep the geoprocessor's current setting so it can be put back after the run.
            Dim addTo As Boolean = gp.AddOutputsToMap
            gp.AddOutputsToMap = addtoMap
            Dim result As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult = gp.Execute("CreateFeatureClass_management", paramList, Nothing)
            ' Severity 0 is information, 1 is a warning and 2 is an error. A run with only
            ' warnings counts as success and clears exMessage.
            If result.MaxSeverity < 2 Then
                exMessage = ""
                ' The feature class is opened only when the tool did not report an error.
                CreateFeatureClassGP = gpU.OpenFeatureClassFromString(path & "\" & layerName)
            Else
                exMessage = ReturnGPMessages(result)
            End If
            gp.AddOutputsToMap = addTo

        Catch ex As Exception
            exMessage = ex.ToString
            CreateFeatureClassGP = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns all the GP messages in an GP result
    ''' </summary>
    ''' <param name="gpResult">Geoprocessor result object</param>
    Public Shared Function ReturnGPMessages(ByVal gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult) As String
        Dim i As Long
        Dim str As String
        ' Each message is prefixed with a line break, so the text starts with vbCrLf. With no
        ' messages the result is Nothing.
        For i = 0 To gpResult.MessageCount - 1
            str = str & vbCrLf & gpResult.GetMessage(i)
        Next
        Return str
    End Function
    ''' <summary>
    ''' Returns the geometry type to a string representation which can be used by gp tool "Create Feature Class"
    ''' </summary>
    ''' <param name="geometryType">Geometry type</param>
    ''' <param name="exMessage">Message in case of exception</param>
    Public Shared Function ReturnGeometryTypeString(ByVal geometryType As esriGeometryType, ByRef exMessage As String) As String
        ' Any type not listed below falls back to this default. For example,
        ' esriGeometryMultiPatch gives "POLYGON".
        Dim geomType As String = "POLYGON"
        Try
            Select Case geometryType
                Case esriGeometryType.esriGeometryPoint
                    geomType = ApConfigWSHP.K_POINT
                Case esriGeometryType.esriGeometryMultipoint
                    geomType = "MULTIPOINT"
                Case esriGeometryType.esriGeometryPolyline
                    geomType = "POLYLINE"
                Case esriGeometryType.esriGeometryPolygon
                    geomType = "POLYGON"
            End Select

            ReturnGeometryTypeString = geomType
        Catch ex As Exception
            exMessage = ex.Message & "," & ex.StackTrace
            ReturnGeometryTypeString = ""
        End Try
    End Function
End Class
