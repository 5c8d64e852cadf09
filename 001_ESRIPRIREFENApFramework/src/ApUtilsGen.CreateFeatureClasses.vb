' Finds an ArcGIS dataset by name in a workspace, and creates feature datasets, feature classes
' and feature-class field sets. GetDatasetByName opens a vector workspace when none is passed. It
' then takes one of three routes: a folder path for directory workspaces, a table lookup when
' DatasetsName is "*", or a walk through an enumeration of datasets. The three
' create-feature-class functions and CreateIFieldsForFeatureClass share one sequence. They strip
' disallowed characters from the name, pick a CLSID from the feature type when none is supplied,
' and make sure the field set holds an OID field and a geometry field. The name of the last
' geometry field becomes the shape field. The create functions then build the class and set its
' alias to the cleaned name.
Imports System
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.VisualBasic

Imports ESRI.ArcGIS.ADF
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseExtensions
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

Namespace ESRI.PRIREFEN.ApFramework
    Partial Public Class ApUtilsGen

#Region "Classes Implementing the pUtilsSupp Interface"

#End Region

#Region "connect to workspaces"

        ''' <summary>
        ''' Returns the first dataset whose name matches DatasetName, converted to IGeoDataset on
        ''' return, or Nothing when nothing matches or an error is caught. The match ignores case,
        ''' and DatasetType narrows it unless it is esriDTAny. When pWorkspace is supplied,
        ''' WorkSpaceName is still used to build the folder path in the directory branch.
        ''' </summary>
        Public Function GetDatasetByName(ByVal hParentHwnd As Integer, ByVal WorkSpaceName As String, ByVal DatasetsName As String, ByVal DatasetName As String, Optional ByVal DatasetType As ESRI.ArcGIS.Geodatabase.esriDatasetType = esriDatasetType.esriDTAny, Optional ByVal pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing) As ESRI.ArcGIS.Geodatabase.IGeoDataset

            Dim pEnumDataset As ESRI.ArcGIS.Geodatabase.IEnumDataset = Nothing
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset

            Dim pOutDataset As ESRI.ArcGIS.Geodatabase.IDataset = Nothing
            Dim pSubDataset As ESRI.ArcGIS.Geodatabase.IDataset = Nothing
            Dim sDatasetName As String
            Dim sPath As String
            Dim pRasterWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            Dim pFeatWS As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
            Dim tmpDatasetName As String

            ' Two comparison keys are prepared. sDatasetName is the upper-cased full name for
            ' exact matches. tmpName is the GetLayerBaseName form, used for the fallback match
            ' inside the enumeration loop.
            sDatasetName = UCase(DatasetName)
            Dim tmpName As String = GetLayerBaseName(DatasetName)
            Try

                ' open the workspace 

                If pWorkspace Is Nothing Then pWorkspace = OpenVectorWorkSpace(WorkSpaceName, hParentHwnd)

                ' now test to see if we have what we need
                ' two cases we need to look for a dataset, or a subset  of a dataset
                If pWorkspace.IsDirectory() Then

                    ' With a DatasetsName, the search folder becomes
                    ' GetPathNameWithBackSlash(WorkSpaceName) followed by DatasetsName, which is a
                    ' subfolder of the workspace. Without one, the workspace's own PathName is
                    ' searched.
                    If DatasetsName <> "" Then
                        sPath = ApConfigBasic.GetPathNameWithBackSlash(WorkSpaceName)
                        sPath = sPath & DatasetsName 'path is in APUsershape, but dataset is subset folder
                    Else
                        sPath = pWorkspace.PathName
                    End If
                    ' Dir with the Directory attribute returns an empty string when the folder
                    ' does not exist. In that case nothing is opened, no error is raised, and the
                    ' function returns Nothing.
                    If Dir(sPath, FileAttribute.Directory) <> "" Then
                        ' Only a raster request goes through a raster workspace. Every other
                        ' DatasetType, esriDTAny included, reopens the folder as a vector
                        ' workspace and calls OpenFeatureClass. An open failure lands in the Catch
                        ' and yields Nothing.
                        If DatasetType = ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTRasterDataset Then
                            pRasterWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactoryClass
                            pOutDataset = CType(pRasterWorkspaceFactory.OpenFromFile(sPath, 0), ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace).OpenRasterDataset(DatasetName)
                        Else
                            ' This replaces the local pWorkspace only, since the parameter is
                            ' ByVal. The caller's workspace reference is not changed.
                            pWorkspace = OpenVectorWorkSpace(sPath, hParentHwnd)
                            pFeatWS = CType(pWorkspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
                            pOutDataset = pFeatWS.OpenFeatureClass(DatasetName)
                        End If
                    End If
                    ' directory case dataset can be a shape file, A coverage, or a raster, or a tin
                ElseIf DatasetsName = "*" Then 'check for all tables
                    '   tables do not have a datasetname, only a workspace name
                    '   list all tables and if the names match then ok
                    pFeatWS = CType(pWorkspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace)
                    ' In the "*" branch, a lookup happens only for esriDTFeatureClass, through
                    ' GetpTableInWorkspace. Any other type leaves pOutDataset as Nothing.
                    If DatasetType = esriDatasetType.esriDTFeatureClass Then
                        pDataset = CType(GetpTableInWorkspace(pFeatWS, DatasetName), ESRI.ArcGIS.Geodatabase.IDataset)
                        pOutDataset = pDataset
                    End If
                Else
                    ' The named feature dataset is fetched first and then used in one of three
                    ' ways: returned directly, searched through its Subsets, or skipped in favour
                    ' of the whole workspace when it cannot be found.
                    If DatasetsName <> "" Then
                        ' get the dataset and check its type 
                        pSubDataset = GetpDataset(pWorkspace, DatasetsName, esriDatasetType.esriDTFeatureDataset)

                        ' A request for the feature dataset itself returns it at once.
                        ' pEnumDataset stays Nothing here, so the search loop below is skipped.
                        If DatasetType = esriDatasetType.esriDTFeatureDataset Then
                            pOutDataset = pSubDataset
                        ElseIf Not pSubDataset Is Nothing Then
                            pEnumDataset = pSubDataset.Subsets
                        Else
                            ' When the named feature dataset is missing, the search falls back to
                            ' every dataset of the requested type in the workspace. A same-named
                            ' dataset outside the feature dataset can therefore still be returned.
                            pEnumDataset = pWorkspace.Datasets(DatasetType)
                        End If
                    Else
                        ' get all data of the dataset type
                        pEnumDataset = pWorkspace.Datasets(DatasetType)
                    End If
                    ' Each dataset is visited once, in the order Next gives. The loop ends at the
                    ' first accepted match or when Next returns Nothing, so a duplicate name later
                    ' in the enumeration is never seen.
                    If Not pEnumDataset Is Nothing Then
                        pDataset = pEnumDataset.Next
                        While Not (pDataset) Is Nothing
                            ' The exact match compares the trimmed, upper-cased enumeration name
                            ' with the upper-cased request. For example, "Roads" matches "ROADS "
                            ' but not "Roads.shp". The second case falls through to the base-name
                            ' check.
                            If sDatasetName = Trim(UCase(pDataset.Name)) Then
                                If DatasetType = esriDatasetType.esriDTAny Then
                                    pOutDataset = pDataset
                                    Exit While
                                Else
                                    ' A name match with the wrong type does not end the search.
                                    ' The loop advances and keeps looking, because a workspace can
                                    ' hold same-named datasets of different types.
                                    If (pDataset.Type = DatasetType) Then
                                        pOutDataset = pDataset
                                        Exit While
                                    Else
                                        pDataset = pEnumDataset.Next
                                    End If
                                End If

                            Else
                                'find name with no extension of coverage type
                                tmpDatasetName = GetLayerBaseName(pDataset.Name)
                                ' The fallback compares GetLayerBaseName forms, ignoring case.
                                ' Names that differ only in what GetLayerBaseName removes
                                ' therefore still match, and the same type filter applies as in
                                ' the exact match.
                                If UCase(tmpName) = UCase(tmpDatasetName) Then 'same name without extension
                                    'dataset type also
                                    If DatasetType = esriDatasetType.esriDTAny Then
                                        pOutDataset = pDataset
                                        Exit While
                                    ElseIf pDataset.Type = DatasetType Then
                                        'match the dataset type found
                                        pOutDataset = pDataset
                                        Exit While
                                    End If

                                End If

                                ' This advance is reached only when the base-name check fails or
                                ' the type differs. Every accepted match leaves through Exit
                                ' While.
                                pDataset = pEnumDataset.Next
                            End If

                        End While ' end find  dataset

                    End If

                End If  ' shpfile, raster, or workspace path name

            Catch ex As Exception
                ' The exception message is written to the log under the -3024 tag, and the caller
                ' receives Nothing instead of an exception.
                ApConfigBasic.write2Log("GetDatasetByName,-3024 " & ex.Message, False)
                pOutDataset = Nothing
            Finally
                ' The feature dataset opened as a container is released here. It is skipped when
                ' it is itself the result, because releasing it would invalidate the reference
                ' being returned.
                If Not pSubDataset Is Nothing AndAlso Not pSubDataset Is pOutDataset Then
                    Marshal.ReleaseComObject(pSubDataset)
                    pSubDataset = Nothing

                End If

            End Try
            ' Assigning the function name converts the IDataset to IGeoDataset. A dataset that
            ' lacks that interface cannot be returned this way.
            GetDatasetByName = pOutDataset

        End Function
#End Region

#Region "workspace and dataset create-delete"
        ''' <summary>
        ''' Creates a feature dataset named Name in WorkSpace and returns it, or Nothing when
        ''' WorkSpace is Nothing or creation fails. WorkSpace is ByRef but is never reassigned.
        ''' </summary>
        Public Function CreateDataset(ByVal Name As String, ByRef WorkSpace As ESRI.ArcGIS.Geodatabase.IWorkspace, Optional ByVal pSR As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) As ESRI.ArcGIS.Geodatabase.IFeatureDataset

            Dim pFeatureDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset = Nothing
            Dim pSR1 As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
            Try
                If WorkSpace Is Nothing Then Exit Try   ' nothing to do
                If Not pSR Is Nothing Then
                    ' The caller's spatial reference is cloned, so the new dataset does not share
                    ' the caller's object.
                    pSR1 = CType(CType(pSR, ESRI.ArcGIS.esriSystem.IClone).Clone, ESRI.ArcGIS.Geometry.ISpatialReference)
                End If
                ' With no spatial reference given, a default unknown coordinate system is built.
                ' Its X and Y domains run from -1,000,000 to 2,000,000 on each axis, with the
                ' false origin at (-1,000,000, -1,000,000) and 1.0 units. Its M domain runs from 0
                ' to 21474.83645. Its Z domain runs from -1,000,000 to 21474.83645, and its Z
                ' false origin and units are 0 and 100000.
                If pSR1 Is Nothing Then
                    pSR1 = New ESRI.ArcGIS.Geometry.UnknownCoordinateSystemClass()

                    pSR1.SetDomain(-1000000.0, 2000000.0, -1000000.0, 2000000.0)
                    pSR1.SetFalseOriginAndUnits(-1000000.0, -1000000.0, 1.0)
                    pSR1.SetMDomain(0.0, 21474.83645)

                    pSR1.SetZDomain(-1000000.0, 21474.83645)
                    pSR1.SetZFalseOriginAndUnits(0.0, 100000.0)

                End If

                ' The workspace must support IFeatureWorkspace. If it does not, the cast throws
                ' and the Catch returns Nothing.
                pFeatureDataset = CType(WorkSpace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).CreateFeatureDataset(Name, pSR1)

            Catch ex As Exception
                ' Failures are shown to the user in a message box rather than logged, and Nothing
                ' is returned.
                MsgBox("CreateDataset " & ex.ToString)
                pFeatureDataset = Nothing

            End Try
            Return pFeatureDataset
        End Function


        ''' <summary>
        ''' Creates a feature class directly in a feature workspace from fields the caller supplies.
        ''' The field set is not checked for OID or geometry fields, and shpFieldName is passed
        ''' through unchanged. The result is Nothing when the cleaned name still fails the check or
        ''' creation throws.
        ''' </summary>
        Public Function CreateWorkspaceFeatureClass(ByRef pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, _
                                                ByVal sName As String, _
                                                ByVal pFields As ESRI.ArcGIS.Geodatabase.IFields, _
                                                Optional ByVal pCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal pCLSEXT As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal intFeatureType As Short = esriFeatureType.esriFTSimple, _
                                                Optional ByVal shpFieldName As String = "SHAPE", _
                                                Optional ByVal ConfigKeyWord As String = "") As ESRI.ArcGIS.Geodatabase.IFeatureClass
            'note no geometry def for gdb's

            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing


            Try
                ' s holds the characters that are not allowed in the class name: the listed
                ' punctuation, a space, and a double quote added with Chr(&H22).
                s = "!~#$%^&*()-+= `/?><,';:" & Chr(&H22)
                ' Offending characters are removed first and the name is checked again. Only a
                ' name that still fails after removal stops creation, and the function then
                ' returns Nothing.
                If Not pUtilsSup.FileNameOk(sName, s) Then sName = pUtilsSup.StringReplaceCharsIndiv(sName, s, "")
                If Not pUtilsSup.FileNameOk(sName, s) Then
                    Exit Try
                End If
                pFeatureClass = pFeatureWorkspace.CreateFeatureClass(sName, pFields, pCLSID, pCLSEXT, CType(intFeatureType, ESRI.ArcGIS.Geodatabase.esriFeatureType), shpFieldName, ConfigKeyWord)
                ' The alias is set to the cleaned name only for workspaces that are not
                ' file-system workspaces. Classes created in file-system workspaces keep whatever
                ' alias creation gave them.
                If CType(pFeatureWorkspace, ESRI.ArcGIS.Geodatabase.IWorkspace).Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                    Dim plassedit As ESRI.ArcGIS.Geodatabase.IClassSchemaEdit
                    plassedit = pFeatureClass
                    plassedit.AlterAliasName(sName)
                End If

            Catch ex As Exception
                ' The failure is logged under the -3118 tag, and Nothing is returned, even when
                ' the class was created before the alias step failed.
                ApConfigBasic.write2Log("CreateWorkspaceFeatureClass,-3118 " & ex.Message, False)
                pFeatureClass = Nothing
            End Try
            CreateWorkspaceFeatureClass = pFeatureClass
        End Function

        ''' <summary>
        ''' Creates a feature class in a workspace and fills in whatever the field set lacks. When
        ''' pFields is Nothing, a geometry field and an OID field are built. When pFields is
        ''' supplied, a missing OID or geometry field is appended to it. On Error Resume Next means
        ''' a failing statement is skipped and execution continues. The function returns Nothing on
        ''' any early exit.
        ''' </summary>
        Public Function CreateWorkspaceFeatureClass2(ByRef pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, _
                                                ByVal sName As String, _
                                                ByVal pFields As ESRI.ArcGIS.Geodatabase.IFields, _
                                                Optional ByVal pCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal pCLSEXT As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                Optional ByVal intFeatType As Short = esriFeatureType.esriFTSimple, _
                                                Optional ByVal shpFieldName As String = "SHAPE", _
                                                Optional ByVal ConfigKeyWord As String = "", _
                                                Optional ByVal OIDFldName As String = "OID", _
                                                Optional ByVal SpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, _
                                                Optional ByVal bHasM As Boolean = False, _
                                                Optional ByVal bHasZ As Boolean = False, _
                                                Optional ByVal GridSize As Double = 0.0#, _
                                                Optional ByVal WorkspacePath As String = "") As ESRI.ArcGIS.Geodatabase.IFeatureClass
            'uses the pFields(...) and creates a feature class in the worksapce withthe FEATURECLASS - SHAPE filed 
            'note no geometry def for gdb's
            On Error Resume Next
            Dim pClassEdit As ESRI.ArcGIS.Geodatabase.IClassSchemaEdit
            Dim pWS As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            Dim bCreateFieldsOK As Boolean = True
            Dim bhasOIDfld As Boolean
            Dim bhasGeomTypeFld As Boolean
            Dim ipos As Short

            ' The same disallowed-character list is used here, applied in two steps: the first
            ' check decides whether to strip characters, and the second decides whether to give
            ' up.
            s = "!~#$%^&*()-+= `/?><,';:" & Chr(&H22)
            bCreateFieldsOK = pUtilsSup.FileNameOk(sName, s)
            If Not bCreateFieldsOK Then
                sName = pUtilsSup.StringReplaceCharsIndiv(sName, s, "")
            End If

            bCreateFieldsOK = pUtilsSup.FileNameOk(sName, s)
            If Not bCreateFieldsOK Then
                Exit Function
            End If



            ' geomType is clamped before any other use. esriGeometryAny, a value above 20 and a
            ' negative value all become esriGeometryPoint, so a caller's 99 produces a point
            ' class.
            If geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny Or geomType > 20 Or geomType < 0 Then
                geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
            End If

            ' pFeatureWorkspace is ByRef. A workspace opened here from WorkspacePath is therefore
            ' handed back to the caller. If opening fails, the function returns Nothing.
            If pFeatureWorkspace Is Nothing Then pFeatureWorkspace = OpenFeatureWorkspace(WorkspacePath)
            If pFeatureWorkspace Is Nothing Then
                Exit Function
            End If
            pWS = pFeatureWorkspace
            ' A CLSID is derived from the feature type only when none is supplied or its Value is
            ' empty. When the caller passes a CLSID, the geometry coercions below and the
            ' annotation stop are both skipped.
            If (pCLSID Is Nothing) Or IsNothing(pCLSID.Value) Then
                pCLSID = Nothing
                pCLSID = New ESRI.ArcGIS.esriSystem.UIDClass
                ' A feature type of 0 is treated as simple, so the Select below always finds a
                ' case for it.
                If intFeatType = 0 Then intFeatType = esriFeatureType.esriFTSimple
                Select Case intFeatType
                    Case esriFeatureType.esriFTSimple
                        pCLSID.Value = "esriGeoDatabase.Feature"
                        ' A simple feature class with the Line geometry type is switched to
                        ' Polyline, so the class stores multi-segment lines.
                        If geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine Then geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                    Case esriFeatureType.esriFTSimpleJunction
                        geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint 'can't have a simple junction with other than a point geometry
                        pCLSID.Value = "esriGeoDatabase.SimpleJunctionFeature"
                    Case esriFeatureType.esriFTComplexJunction
                        pCLSID.Value = "esriGeoDatabase.ComplexJunctionFeature"
                    ' Both edge types are forced to Polyline whatever geomType was. Complex
                    ' junctions keep the caller's geometry type.
                    Case esriFeatureType.esriFTSimpleEdge
                        geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                        pCLSID.Value = "esriGeoDatabase.SimpleEdgeFeature"
                    Case esriFeatureType.esriFTComplexEdge
                        geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                        pCLSID.Value = "esriGeoDatabase.ComplexEdgeFeature"
                    Case esriFeatureType.esriFTAnnotation
                        ' Annotation classes are not handled. Clearing the flag skips all field
                        ' work and creation, so the function returns Nothing.
                        bCreateFieldsOK = False

                End Select
            End If

            If bCreateFieldsOK Then
                ' The default field set lists the geometry field first and the OID second. Both
                ' use the caller's names, spatial reference, grid size and M/Z flags.
                If (pFields Is Nothing) Or IsNothing(pFields) Then
                    pFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
                    ' Define the shape
                    pFieldsEdit.AddField(CreateGeometryField(geomType, GridSize, 0, bHasM, bHasZ, SpatialRef, shpFieldName))

                    ' Define ObjectID
                    pFieldsEdit.AddField(CreateField(OIDFldName, esriFieldType.esriFieldTypeOID, "OID", Nothing, True, 0, 0))
                    pFields = pFieldsEdit

                End If
                bhasGeomTypeFld = False
                bhasOIDfld = False
                ' The scan stops as soon as both an OID field and a geometry field have been seen.
                ' Which other fields exist is not examined.
                For ipos = 0 To pFields.FieldCount - 1
                    Dim pField As ESRI.ArcGIS.Geodatabase.IField
                    pField = pFields.Field(ipos)
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeOID Then
                        bhasOIDfld = True
                    End If
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeGeometry Then
                        bhasGeomTypeFld = True
                    End If
                    If bhasOIDfld = True And bhasGeomTypeFld = True Then
                        Exit For
                    End If
                Next

                ' A missing OID field is appended to the same IFields object the caller passed.
                ' The caller's field collection therefore gains the field too.
                If Not bhasOIDfld Then
                    ' Define ObjectID
                    pFieldsEdit = pFields
                    pFieldsEdit.AddField(CreateField(OIDFldName, esriFieldType.esriFieldTypeOID, "object identifer", Nothing, True, 0, 0))

                End If
                ' A missing geometry field is added with the already-coerced geomType. For
                ' example, a simple-edge request gets a Polyline shape field even if Point was
                ' asked for.
                If Not bhasGeomTypeFld Then
                    pFieldsEdit = pFields
                    ' Define the shape
                    pFieldsEdit.AddField(CreateGeometryField(geomType, GridSize, 0, bHasM, bHasZ, SpatialRef, shpFieldName))
                End If
                '#create a new fclass 
                If (pCLSEXT Is Nothing) Or IsNothing(pCLSEXT.Value) Then
                    ' An extension UID with an empty Value is treated as no extension at all, so
                    ' Nothing is passed to CreateFeatureClass.
                    pCLSEXT = Nothing
                End If

                Dim FldShape As String = ""

                ' The shape field name is taken from the fields, not from shpFieldName. When
                ' several geometry fields exist, the last one wins. A supplied field set with
                ' geometry field "GEOM" therefore creates the class with "GEOM" as its shape
                ' field.
                For ipos = 0 To pFields.FieldCount - 1
                    Dim pField As ESRI.ArcGIS.Geodatabase.IField
                    pField = pFields.Field(ipos)
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeGeometry Then
                        FldShape = pField.Name

                    End If

                Next
                ' The feature type is passed as the possibly adjusted intFeatType, and the result
                ' is assigned straight to the function name.
                CreateWorkspaceFeatureClass2 = pFeatureWorkspace.CreateFeatureClass(sName, pFields, pCLSID, pCLSEXT, CType(intFeatType, ESRI.ArcGIS.Geodatabase.esriFeatureType), FldShape, ConfigKeyWord)
                ' As in CreateWorkspaceFeatureClass, the alias is set to the cleaned name only
                ' outside file-system workspaces.
                If pWS.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                    pClassEdit = CType(CreateWorkspaceFeatureClass2, ESRI.ArcGIS.Geodatabase.IClassSchemaEdit)
                    pClassEdit.AlterAliasName(sName)
                End If
            End If

        End Function

        ''' <summary>
        ''' Creates a feature class inside an existing feature dataset, with the same
        ''' field-completion sequence as CreateWorkspaceFeatureClass2. Errors are handled with
        ''' Try/Catch instead of On Error. Any exit from the Try returns the current pFeatureClass,
        ''' which is Nothing unless creation already succeeded.
        ''' </summary>
        Public Function CreateDatasetFeatureClass(ByRef pFDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset, _
                                                ByVal strName As String, _
                                                ByVal featType As ESRI.ArcGIS.Geodatabase.esriFeatureType, _
                                                Optional ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                Optional ByVal pFields As ESRI.ArcGIS.Geodatabase.IFields = Nothing, _
                                                Optional ByVal pCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal pCLSEXT As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal strConfigWord As String = "", _
                                                Optional ByVal OIDFldName As String = "OID", _
                                                Optional ByVal ShpFldName As String = "Shape", _
                                                Optional ByVal SpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, _
                                                Optional ByVal bHasM As Boolean = False, _
                                                Optional ByVal bHasZ As Boolean = False, _
                                                Optional ByVal GridSize As Double = 0.0#) As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit

            Dim bhasOIDfld As Boolean
            Dim bhasGeomTypeFld As Boolean
            Dim ipos As Short
            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
            Try
                ' The name is cleaned and checked before pFDS is examined. A bad name and a
                ' missing feature dataset both end in Nothing.
                s = "!~#$%^&*()-+= `/?><,';:" & Chr(&H22)
                If Not pUtilsSup.FileNameOk(strName, s) Then strName = pUtilsSup.StringReplaceCharsIndiv(strName, s, "")
                If Not pUtilsSup.FileNameOk(strName, s) Then Exit Try

                If pFDS Is Nothing Then Exit Try 'nothing to do
                ' Only esriGeometryAny is replaced by Point here. Out-of-range values are passed
                ' on unchanged, unlike in CreateWorkspaceFeatureClass2.
                If geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny Then
                    geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                End If
                ' OrElse stops the Value check when pCLSID is Nothing. The CLSID is derived from
                ' featType only when none is usable.
                If (pCLSID Is Nothing) OrElse IsNothing(pCLSID.Value) Then
                    pCLSID = Nothing
                    pCLSID = New ESRI.ArcGIS.esriSystem.UIDClass
                    If featType = 0 Then featType = esriFeatureType.esriFTSimple
                    Select Case featType
                        Case esriFeatureType.esriFTSimple
                            pCLSID.Value = "esriGeoDatabase.Feature"
                            If geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine Then geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                        Case esriFeatureType.esriFTSimpleJunction
                            geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                            pCLSID.Value = "esriGeoDatabase.SimpleJunctionFeature"
                        Case esriFeatureType.esriFTComplexJunction
                            pCLSID.Value = "esriGeoDatabase.ComplexJunctionFeature"
                        Case esriFeatureType.esriFTSimpleEdge
                            geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline

                            pCLSID.Value = "esriGeoDatabase.SimpleEdgeFeature"
                        Case esriFeatureType.esriFTComplexEdge
                            geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                            pCLSID.Value = "esriGeoDatabase.ComplexEdgeFeature"
                        ' Annotation is rejected by leaving the Try, so no class is created and
                        ' Nothing is returned.
                        Case esriFeatureType.esriFTAnnotation
                            Exit Try

                    End Select
                End If


                ' A default field set is built when none is given: geometry first, then an OID
                ' field with the caller's OIDFldName.
                If (pFields Is Nothing) OrElse IsNothing(pFields) Then
                    pFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
                    ' Define the shape
                    pFieldsEdit.AddField(CreateGeometryField(geomType, GridSize, 0, bHasM, bHasZ, SpatialRef, ShpFldName))

                    ' Define ObjectID
                    pFieldsEdit.AddField(CreateField(OIDFldName, esriFieldType.esriFieldTypeOID, "object identifer", Nothing, True, 0, 0))
                    pFields = pFieldsEdit

                End If
                bhasGeomTypeFld = False
                bhasOIDfld = False
                ' The scan stops once both an OID field and a geometry field are found. The two
                ' checks below add only what is missing.
                For ipos = 0 To pFields.FieldCount - 1
                    Dim pField As ESRI.ArcGIS.Geodatabase.IField
                    pField = pFields.Field(ipos)
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeOID Then
                        bhasOIDfld = True
                    End If
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeGeometry Then
                        bhasGeomTypeFld = True
                    End If
                    If bhasOIDfld = True And bhasGeomTypeFld = True Then
                        Exit For
                    End If
                Next

                If Not bhasOIDfld Then
                    ' Define ObjectID
                    pFieldsEdit = pFields
                    ' The OID field is appended to the caller's own field collection when one was
                    ' supplied.
                    pFieldsEdit.AddField(CreateField(OIDFldName, esriFieldType.esriFieldTypeOID, "object identifer", Nothing, True, 0, 0))

                End If
                If Not bhasGeomTypeFld Then
                    pFieldsEdit = pFields
                    ' Define the shape
                    pFieldsEdit.AddField(CreateGeometryField(geomType, GridSize, 0, bHasM, bHasZ, SpatialRef, ShpFldName))
                End If
                '#create a new fclass 
                If (pCLSEXT Is Nothing) OrElse IsNothing(pCLSEXT.Value) Then
                    ' An empty extension UID is passed on as Nothing.
                    pCLSEXT = Nothing
                End If

                Dim FldShape As String = ""

                ' The last geometry field's name becomes the shape field. ShpFldName only matters
                ' when a geometry field has to be created here.
                For ipos = 0 To pFields.FieldCount - 1
                    Dim pField As ESRI.ArcGIS.Geodatabase.IField
                    pField = pFields.Field(ipos)
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeGeometry Then
                        FldShape = pField.Name
                    End If
                Next

                ' featType goes through as adjusted above, with 0 already turned into simple.
                pFeatureClass = pFDS.CreateFeatureClass(strName, pFields, pCLSID, pCLSEXT, featType, FldShape, strConfigWord)

                ' Here the alias is always set, because a feature dataset always belongs to a
                ' geodatabase.
                Dim plassedit As ESRI.ArcGIS.Geodatabase.IClassSchemaEdit
                plassedit = CType(pFeatureClass, ESRI.ArcGIS.Geodatabase.IClassSchemaEdit)
                plassedit.AlterAliasName(strName)
            Catch ex As Exception
                ' Errors are shown in a message box with the -3402 tag. pFeatureClass is not
                ' cleared, so a class created before a later failure is still returned.
                MsgBox("CreateDAtasetFeatureClass,-3402 " & ex.Message)
            End Try
            Return pFeatureClass
        End Function
        ''' <summary>
        ''' Builds the field set a feature class of the given type would use, without creating
        ''' anything. It fills in a missing OID field or geometry field exactly as the create
        ''' functions do. It returns Nothing for annotation, or when the supplied CLSID check fails
        ''' under On Error Resume Next.
        ''' </summary>
        Public Function CreateIFieldsForFeatureClass(ByVal featType As ESRI.ArcGIS.Geodatabase.esriFeatureType, _
                                                Optional ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                                Optional ByVal pFields As ESRI.ArcGIS.Geodatabase.IFields = Nothing, _
                                                Optional ByVal pCLSID As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal pCLSEXT As ESRI.ArcGIS.esriSystem.UID = Nothing, _
                                                Optional ByVal strConfigWord As String = "", _
                                                Optional ByVal OIDFldName As String = "OID", _
                                                Optional ByVal ShpFldName As String = "Shape", _
                                                Optional ByVal SpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing, _
                                                Optional ByVal bHasM As Boolean = False, _
                                                Optional ByVal bHasZ As Boolean = False, _
                                                Optional ByVal GridSize As Double = 0.0#) As ESRI.ArcGIS.Geodatabase.IFields
            ' uses the pFields(...) and creates a feature class in the worksapce withthe FEATURECLASS - SHAPE filed 
            ' note no geometry def for gdb's
            On Error Resume Next

            Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit

            Dim bCreateFieldsOK As Boolean = True
            Dim ipos As Short
            ' Only esriGeometryAny is replaced by Point. The geometry field then uses this value,
            ' adjusted further by the feature type below.
            If geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny Then
                geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
            End If


            bCreateFieldsOK = True
            ' The CLSID is derived here only to drive the feature-type rules for the geometry type
            ' and the annotation stop. pCLSID is ByVal, so the chosen value never reaches the
            ' caller.
            If (pCLSID Is Nothing) Or IsNothing(pCLSID.Value) Then
                pCLSID = Nothing
                pCLSID = New ESRI.ArcGIS.esriSystem.UIDClass
                If featType = 0 Then featType = esriFeatureType.esriFTSimple
                Select Case featType
                    Case esriFeatureType.esriFTSimple
                        pCLSID.Value = "esriGeoDatabase.Feature"
                        If geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryLine Then geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                    Case esriFeatureType.esriFTSimpleJunction
                        ' Simple junctions are forced to Point geometry, and edges to Polyline.
                        ' The geometry field added below uses the forced type.
                        geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint  'only allowed geom type
                        pCLSID.Value = "esriGeoDatabase.SimpleJunctionFeature"
                    Case esriFeatureType.esriFTComplexJunction
                        pCLSID.Value = "esriGeoDatabase.ComplexJunctionFeature"
                    Case esriFeatureType.esriFTSimpleEdge
                        geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                        pCLSID.Value = "esriGeoDatabase.SimpleEdgeFeature"
                    Case esriFeatureType.esriFTComplexEdge
                        geomType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                        pCLSID.Value = "esriGeoDatabase.ComplexEdgeFeature"
                    Case esriFeatureType.esriFTAnnotation
                        ' Annotation clears the flag, and the function returns Nothing instead of
                        ' a field set.
                        bCreateFieldsOK = False
                End Select
            End If

            If bCreateFieldsOK Then

                Dim bhasOIDfld As Boolean
                Dim bhasGeomTypeFld As Boolean

                ' The default set lists the geometry field first and the OID field second, with
                ' the same arguments the create functions use.
                If (pFields Is Nothing) Or IsNothing(pFields) Then
                    pFieldsEdit = New ESRI.ArcGIS.Geodatabase.FieldsClass
                    ' Define the shape
                    pFieldsEdit.AddField(CreateGeometryField(geomType, GridSize, 0, bHasM, bHasZ, SpatialRef, ShpFldName))

                    ' Define ObjectID
                    pFieldsEdit.AddField(CreateField(OIDFldName, esriFieldType.esriFieldTypeOID, "object identifer", Nothing, True, 0, 0))
                    pFields = pFieldsEdit

                End If
                bhasGeomTypeFld = False
                bhasOIDfld = False
                For ipos = 0 To pFields.FieldCount - 1
                    Dim pField As ESRI.ArcGIS.Geodatabase.IField
                    pField = pFields.Field(ipos)
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeOID Then
                        bhasOIDfld = True
                    End If
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeGeometry Then
                        bhasGeomTypeFld = True

                    End If
                    If bhasOIDfld = True And bhasGeomTypeFld = True Then
                        Exit For
                    End If
                Next

                ' A missing OID field is added to the supplied collection itself. The caller's
                ' IFields object and the returned value are the same object in that case.
                If Not bhasOIDfld Then
                    ' Define ObjectID
                    pFieldsEdit = pFields
                    pFieldsEdit.AddField(CreateField(OIDFldName, esriFieldType.esriFieldTypeOID, "object identifer", Nothing, True, 0, 0))

                End If
                ' The geometry field is added only when the scan found none. An existing geometry
                ' field is left as it is, even if its type differs from geomType.
                If Not bhasGeomTypeFld Then
                    pFieldsEdit = pFields
                    ' Define the shape
                    pFieldsEdit.AddField(CreateGeometryField(geomType, GridSize, 0, bHasM, bHasZ, SpatialRef, ShpFldName))
                End If

                If (pCLSEXT Is Nothing) Or IsNothing(pCLSEXT.Value) Then
                    pCLSEXT = Nothing
                End If

                Dim FldShape As String = ""

                For ipos = 0 To pFields.FieldCount - 1
                    Dim pField As ESRI.ArcGIS.Geodatabase.IField
                    pField = pFields.Field(ipos)
                    If pField.Type = esri.arcgis.geodatabase.esriFieldType.esriFieldTypeGeometry Then
                        FldShape = pField.Name
                    End If
                Next
            Else
                ' Nothing is returned only for the annotation case. Every other path returns the
                ' completed field set.
                pFields = Nothing
            End If

            Return pFields
        End Function
#End Region

#Region "fieldsedit"

#End Region

    End Class
End Namespace
