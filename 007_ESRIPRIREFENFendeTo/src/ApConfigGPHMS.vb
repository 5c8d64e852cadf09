Option Strict Off
Imports System
Imports System.Collections
Imports System.Linq

Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework 
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Partial Public Class ApConfigGP
    Inherits ApConfig


    ''' <summary>
    ''' Return a Hash Table Key Given its Value.
    ''' Note: This will only work when there is a unique key for the corresponding Value.
    ''' </summary>
    ''' <param name="hashTable">The Hash Table to search in.</param>
    ''' <param name="value">The value for which to find the key.</param>
    ''' <returns>A Unique Key corresponding to the Value, otherwise, Nothing is returned.</returns>
    Public Shared Function ReturnHashKeyForValue(ByVal hashTable As Hashtable, ByVal value As Object) As Object

        ' Returns the first matching key in Hashtable enumeration order, which is unspecified, so
        ' with duplicate values any matching key may come back. A null table or values that cannot
        ' be compared late-bound yield Nothing.
        Try
            For Each key As Object In hashTable.Keys
                If hashTable(key) = value Then Return key
            Next
        Catch ex As Exception
            Return Nothing

        End Try
        Return Nothing


    End Function


    ''' <summary>
    ''' Makes sure a string representing a number is interpreted appropriately (e.g. has proper decimal delimiter)
    ''' </summary>
    ''' <param name="NumbertoParse">The number we would like to ensure we can use without errors.</param>
    ''' <returns>String, string that can be safely parsed into text appropriately.</returns>
    Public Shared Function ParseNumberWithRegionalSettingsDelimiter(ByVal NumbertoParse As String) As String

        ' Acts only when the string lacks the current separator, and then replaces every
        ' occurrence of the other one. With "," as separator, "3.5" becomes "3,5", but "1,234.5"
        ' stays as is because it already contains ",".
        Try
            Dim decimalDelimiter As String = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
            If InStr(NumbertoParse, decimalDelimiter) = 0 Then
                If decimalDelimiter = "." Then ' we use US regional settings
                    If InStr(NumbertoParse, ",") > 0 Then NumbertoParse = Replace(NumbertoParse, ",", decimalDelimiter)
                ElseIf decimalDelimiter = "," Then  ' other regional settings
                    If InStr(NumbertoParse, ".") > 0 Then NumbertoParse = Replace(NumbertoParse, ".", decimalDelimiter)
                End If
            End If
        Catch ex As Exception
            'If number is not valid, just go ahead and return the original parameter
            Return NumbertoParse
        End Try

        Return NumbertoParse
    End Function


    Public Shared Function GetLayerFromMap(ByVal layerName As String, ByRef exMessage As String) As ILayer

        ' The match ignores case and the first hit wins. With no match the loop ends, Nothing is
        ' returned and exMessage is left unchanged; exMessage is written only on an exception.
        Try
            Dim layer As IEnumLayer
            Dim GPUtilities As IGPUtilities2 = New GPUtilities
            layer = GPUtilities.GetMapLayers
            layer.Reset()
            Dim nextlayer As ILayer = layer.Next
            While Not nextlayer Is Nothing
                If StrComp(nextlayer.Name, layerName, vbTextCompare) = 0 Then
                    'Needs to be destroyed by an external process.                                
                    Return nextlayer
                End If
                nextlayer = layer.Next
            End While
        Catch ex As Exception
            exMessage = ex.ToString
            Return Nothing

        End Try

    End Function

    Public Shared Function CreateTargetVectorWorkspace(ByRef apProgMgr As ApProgworkMgr, ByVal dbName As String, ByVal vectorLocation As String, ByVal featureDatasetName As String, ByRef spRef As ISpatialReference) As IWorkspace

        ' The extension, compared without case, picks the workspace: ".mdb" a personal
        ' geodatabase, ".gdb" a file geodatabase, anything else the folder vectorLocation\dbName.
        ' Any exception yields Nothing.
        Try

            Dim isPreexisting As Boolean
            Dim vectorWorkspace As IWorkspace

            'create or open DB
            If dbName.ToLower.EndsWith(".mdb") Then
                vectorWorkspace = apProgMgr.pUtils.CreateMDBWorkSpace(dbName, isPreexisting, vectorLocation)
            ElseIf dbName.ToLower.EndsWith(".gdb") Then
                vectorWorkspace = apProgMgr.pUtils.Try2OpenOrCreateFileGDB(vectorLocation, dbName, apProgMgr.pApp.hWnd, isPreexisting, Nothing, True)
            Else ' treat as shapefile workspace for now...
                vectorWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(vectorLocation & "\" & dbName, 0)
            End If

            'if there is a db, create layers for it,delete tables with same name
            'if one already exists from a previous run of the process.
            If Not vectorWorkspace Is Nothing Then

                vectorLocation = vectorWorkspace.PathName

                'create the feature dataset if necessary
                If featureDatasetName <> "" Then
                    Dim pFeatureDatabase As IFeatureWorkspace
                    Dim pFeatureDataset As IFeatureDataset

                    pFeatureDatabase = vectorWorkspace
                    ' A failed open is swallowed so pFeatureDataset stays Nothing and the dataset
                    ' is created below with spRef.
                    Try
                        pFeatureDataset = pFeatureDatabase.OpenFeatureDataset(featureDatasetName)
                    Catch ex As Exception

                    End Try

                    If pFeatureDataset Is Nothing Then
                        pFeatureDataset = apProgMgr.pUtils.CreateDataset(featureDatasetName, vectorWorkspace, spRef)
                    End If
                    vectorLocation = vectorWorkspace.PathName & "\" & featureDatasetName
                End If
                apProgMgr.CreateUniqueIdTables(vectorWorkspace, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_GRIDKEYS), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.K_VECTORKEYS), "LAYERKEY", "HYDROID", "LAYERNAME", "")

            End If
            Return vectorWorkspace
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Attempts to apply a .lyr file from the lyrfiles folder in the application path. 
    ''' </summary>
    ''' <returns>False if there isnt a .lyr file with the appropriate name to apply to the data.</returns>
    Public Shared Function ApplySymbology(ByRef apProgMgr As ApProgworkMgr, ByRef apLayer As ApLayer) As Boolean

        ' AppPath must end with a path separator, because "lyrfiles\" is appended directly. The
        ' file is found by TagName, while the tool receives Name.
        Try
            Dim lyrFilePath As String = ApConfig.AppPath() & "lyrfiles\" & apLayer.TagName & ".lyr"
            If Not IO.File.Exists(lyrFilePath) Then Return False

            Dim gp As IGeoProcessor = New GeoProcessorClass
            Dim res As IGeoProcessorResult
            Dim arArgs As IVariantArray = New VarArrayClass
            arArgs.Add(apLayer.Name)
            arArgs.Add(lyrFilePath)

            '' Apply symbology from layer
            res = gp.Execute("ApplySymbologyFromLayer", arArgs, Nothing)
            apProgMgr.pMxDoc.UpdateContents()
            apProgMgr.pMxDoc.ActiveView.Refresh()
            ' True means only that the file existed and Execute raised no exception.
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Shared Function GetApLayerFullPath(ByVal ApLayer As ApLayer, ByRef datapath As String) As String
        ' One trailing backslash is trimmed before and after adding the dataset. "D:\w.gdb\" with
        ' dataset "Basins" and name "Sub" gives datapath "D:\w.gdb\Basins" and returns
        ' "D:\w.gdb\Basins\Sub". On an exception the result stays "" and datapath may be partly
        ' built.
        Try
            GetApLayerFullPath = ""
            datapath = ApLayer.TargetLocation
            If datapath.EndsWith("\") Then datapath = datapath.Substring(0, datapath.Length() - 1)
            Dim ds As String = ApLayer.TargetDataset
            If ds <> "" Then datapath = datapath & "\" & ds
            If datapath.EndsWith("\") Then datapath = datapath.Substring(0, datapath.Length() - 1)
            Dim layername As String = ApLayer.Name
            GetApLayerFullPath = datapath & "\" & layername

        Catch ex As Exception

        End Try
    End Function

End Class
