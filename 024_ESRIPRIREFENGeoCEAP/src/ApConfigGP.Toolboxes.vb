' Wraps ArcObjects geoprocessing for the rest of ApConfigGP: routing progress and result messages,
' reading the toolboxes a workspace or the geoprocessor can see, finding a tool by name, and
' building a bounding polygon for a raster. Each method stands alone and keeps no state between
' calls. GetGPMessages and ShowMsg are the reporting pair: the first flattens a result's messages
' and an optional exception into one string, the second sends a string to a GP message list or,
' when none is given, to the application's status output. Failures are mostly caught inside, so
' callers check for Nothing, empty collections or negative counts rather than exceptions.
Option Strict Off
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports ESRI.PRIREFEN.GeoCEAP.ApConfig
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB

Partial Public Class ApConfigGP : Inherits ApConfig

#Region "GP Exceution"
    ''' <summary>
    ''' Without a GP message list the type and ErrCode are ignored and the text goes to the status
    ''' output; DoEvents lets the form repaint during long runs.
    ''' </summary>
    Public Shared Sub ShowMsg(ByVal sMsg As String, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing, Optional ByVal iMsgType As ApConfigGP.MsgType = MsgType.INFO, Optional ByVal ErrCode As Integer = -1000)
        If messages Is Nothing Then
            pApProgMgr.pUtils.SetMsg(sMsg)
            System.Windows.Forms.Application.DoEvents()
        Else
            Select Case iMsgType
                Case MsgType.INFO
                    messages.AddMessage(sMsg)
                Case MsgType.WARNING
                    messages.AddWarning(sMsg)
                Case MsgType.ERR
                    ' ErrCode is used only here, so the -1000 default appears only on error
                    ' messages.
                    messages.AddError(ErrCode, sMsg)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Get GP message from ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
    ''' </summary>
    Public Shared Function GetGPMessages(ByVal pGPResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult, Optional ByVal eex As Exception = Nothing) As String
        Dim pGPMsgs As IGPMessages
        Dim pGPMsg As IGPMessage
        Dim i As Integer
        Dim sMsg As String = ""

        If Not pGPResult Is Nothing Then
            pGPMsgs = pGPResult.GetResultMessages
            ' Lines are numbered from the message index; Str adds a leading space, so two messages
            ' give " 0. code:text" and " 1. code:text" joined by CRLF.
            For i = 0 To pGPMsgs.Count - 1
                Try
                    pGPMsg = pGPMsgs.GetMessage(i)
                    If i = 0 Then : sMsg = Str(i) & ". " & pGPMsg.ErrorCode & ":" & pGPMsg.Description
                    Else : sMsg = sMsg & vbCrLf & Str(i) & ". " & pGPMsg.ErrorCode & ":" & pGPMsg.Description
                    End If

                Catch ex As Exception

                End Try
            Next
        End If

        ' The exception text stands alone when no GP messages were gathered, otherwise it is
        ' appended after an "EX: " prefix.
        If Not eex Is Nothing Then
            If sMsg = "" Then
                sMsg = eex.ToString
            Else
                sMsg = sMsg & vbCrLf & "EX: " & eex.ToString
            End If
        End If

        Return sMsg
    End Function

    ''' <summary>
    ''' Return the number of existing toolboxes and names of existing toolboxes to parameter lNames.
    ''' The toolboxes are with name sToolboxNameIn. Return the negated count found so far if an error occurred.
    ''' A Gp toolbox can be in .tbx toolbox file or a toolboxes-collection-based file gdb.
    ''' </summary>
    ''' <param name="sToolboxNameIn">Name of a Toolbox to check or * as all toolboxes. Name may have extension or not.</param>
    ''' <param name="lNames">If Nothing, a new list is created and returned.</param>
    ''' <returns>Return the number of existing toolboxes of with name sToolboxNameIn. Return the negated count found so far if an error occurred.</returns>
    Public Shared Function ToolBoxLoaded(ByVal sToolboxNameIn As String, Optional ByRef lNames As List(Of String) = Nothing) As Integer
        Dim sToolboxName As String
        Dim iCnt As Integer = 0

        Try
            ' lNames is ByRef, so a list created here reaches the caller; an existing list is
            ' appended to, never cleared.
            If lNames Is Nothing Then : lNames = New List(Of String)
            End If

            Dim gp As IGeoProcessor = New GeoProcessor
            Dim pGpEnumList As IGpEnumList
            pGpEnumList = gp.ListToolboxes(sToolboxNameIn)

            sToolboxName = pGpEnumList.Next
            ' The enumeration ends on Nothing or an empty name.
            While Not (sToolboxName Is Nothing Or sToolboxName = "")
                iCnt += 1
                lNames.Add(sToolboxName)
                sToolboxName = pGpEnumList.Next
            End While

            Return iCnt

        Catch ex As Exception
            ' An error before any toolbox is counted returns 0, the same as finding none.
            Return -1 * iCnt
        End Try
    End Function
    ''' <summary>
    ''' Return valid toolboxes as a dictionary (toolbox path to toolbox).
    ''' </summary>
    Public Shared Function GetToolBoxes(ByVal pWorkspace As IWorkspace, ByVal dName2Path As Dictionary(Of String, String), ByRef bIsFileToolbox As Boolean) As Dictionary(Of String, IGPToolbox)
        Dim pWorkspaceFactory As IWorkspaceFactory = New ToolboxWorkspaceFactory
        Dim pToolboxWorkspace As ESRI.ArcGIS.Geoprocessing.IToolboxWorkspace

        ' dName2Path is ByVal, so a dictionary created here is only filled locally; callers
        ' wanting the name lookup must pass their own.
        If dName2Path Is Nothing Then : dName2Path = New Dictionary(Of String, String)
        End If

        Dim dToolboxDic As New Dictionary(Of String, IGPToolbox)
        Try

            ' A workspace that is not a file-system one is cast directly to a toolbox workspace;
            ' otherwise the toolbox workspace is opened from the folder path.
            If Not pWorkspace Is Nothing AndAlso pWorkspace.Type <> esriWorkspaceType.esriFileSystemWorkspace Then
                pToolboxWorkspace = pWorkspace
                bIsFileToolbox = True
            Else
                pToolboxWorkspace = pWorkspaceFactory.OpenFromFile(pWorkspace.PathName, 0)
                bIsFileToolbox = False
            End If

            Dim pGPToolboxes As Object = pToolboxWorkspace.Toolboxes
            pGPToolboxes.Reset()
            Dim pGPToolbox As IGPToolbox = pGPToolboxes.Next
            Dim sFn2 As String

            While Not pGPToolbox Is Nothing
                ' Keys are full paths; dName2Path keys are the lower-case file names, so two
                ' toolboxes with the same file name in different places throw on the second Add
                ' and end the scan with what was collected so far.
                dToolboxDic.Add(pGPToolbox.PathName, pGPToolbox)
                sFn2 = New FileInfo(pGPToolbox.PathName).Name.ToLower()
                dName2Path.Add(sFn2, pGPToolbox.PathName) 'match .tbx, tbx, .gdb or gdb
                pGPToolbox = pGPToolboxes.Next
            End While

        Catch ex As Exception

        End Try

        Return dToolboxDic
    End Function
    ''' <summary>
    ''' Return Nothing if no matched tool found.
    ''' </summary>
    Public Shared Function GetGPToolByName(ByVal pGPToolbox As ESRI.ArcGIS.Geoprocessing.IGPToolbox, ByVal sToolName As String) As ESRI.ArcGIS.Geoprocessing.IGPTool

        Dim pGPTool As ESRI.ArcGIS.Geoprocessing.IGPTool = Nothing
        Dim pGPTools As ESRI.ArcGIS.Geoprocessing.IEnumGPTool
        Dim CheckGPTool As IGPTool = Nothing

        Try
            ' The comparison is case-insensitive and the first tool whose name matches wins.
            sToolName = sToolName.ToLower
            pGPTools = pGPToolbox.Tools
            pGPTool = pGPTools.Next
            While Not pGPTool Is Nothing
                If pGPTool.Name.ToLower = sToolName Then
                    CheckGPTool = pGPTool
                    Exit While
                End If
                pGPTool = pGPTools.Next
            End While
        Catch ex As Exception

        End Try
        ' A null toolbox or name throws inside the Try and also yields Nothing.
        Return CheckGPTool
    End Function

    Public Shared Function GetBoundingPolygonFC(ByVal sPath2Raster As String, Optional ByVal bSimplify As Boolean = False, Optional ByVal bDissolveResults As Boolean = False) As IFeatureClass
        Dim bTemp As Boolean
        Dim pBoundingPolyFC As IFeatureClass
        Dim pGPProcessor As IGeoProcessor = Nothing
        Dim sTempFolder As String = ""
        Dim bDissolved As Boolean = False
        Try
            Dim pGPUtil As IGPUtilities3 = New GPUtilities
            pGPProcessor = New GeoProcessor
            Dim varArray As IVariantArray
            Dim sTempDir As String = System.IO.Path.GetTempPath
            Dim sNullRasterPath As String

            ' Each call gets its own folder under the system temp path to hold the intermediate
            ' IsNull raster "NR".
            sTempFolder = sTempDir & GetDateTimeAsString(Now, False, 0, 0, 0, 0, 0, 0, 0)
            sTempFolder = IIf(sTempFolder.EndsWith("\"), sTempFolder, sTempFolder & "\")
            MakeSureDirExist(sTempFolder, bTemp)
            sNullRasterPath = sTempFolder & "NR"

            varArray = New VarArrayClass
            varArray.Add(sPath2Raster)
            varArray.Add(sNullRasterPath)
            ' IsNull writes 1 for NoData cells and 0 for cells with values, so the polygons built
            ' next split the raster into NoData and data areas.
            pGPProcessor.Execute("IsNull_sa", varArray, Nothing)

            varArray = New VarArrayClass
            varArray.Add(sNullRasterPath)
            varArray.Add("in_memory\BoundingPoly")
            ' The empty last argument leaves the field choice to the tool; the later selection
            ' relies on the gridcode field it writes.
            varArray.Add(IIf(bSimplify, "SIMPLIFY", "NO_SIMPLIFY"))
            varArray.Add("")
            pGPProcessor.Execute("RasterToPolygon_conversion", varArray, Nothing)
            ' Reopened after the deletes below; if a later step throws, Nothing is returned
            ' instead.
            pBoundingPolyFC = pGPUtil.OpenFeatureClassFromString("in_memory\BoundingPoly")

            Dim sBP4Select As String = "RBPoly"
            varArray = New VarArrayClass
            varArray.Add("in_memory\BoundingPoly")
            varArray.Add(sBP4Select)
            ' Selection and deletion need a feature layer, so the in-memory class is wrapped as
            ' layer "RBPoly".
            pGPProcessor.Execute("MakeFeatureLayer_management", varArray, Nothing)

            varArray = New VarArrayClass
            varArray.Add(sBP4Select)
            varArray.Add("NEW_SELECTION")
            varArray.Add("gridcode=1")
            ' Deleting the gridcode=1 polygons through the layer removes the NoData areas from the
            ' underlying in-memory class, leaving only the polygons that cover cells with values.
            pGPProcessor.Execute("SelectLayerByAttribute_management", varArray, Nothing)

            varArray = New VarArrayClass
            varArray.Add(sBP4Select)
            pGPProcessor.Execute("DeleteFeatures_management", varArray, Nothing)

            ' Dissolving merges the remaining polygons into multipart features per grid code; if
            ' it fails, the undissolved polygons are returned instead of failing the whole call.
            If bDissolveResults Then
                Try
                    varArray = New VarArrayClass
                    varArray.Add(sBP4Select)
                    varArray.Add("in_memory\BPDissolved")
                    varArray.Add(FN_GRIDCODE)
                    varArray.Add("")
                    varArray.Add("MULTI_PART")
                    varArray.Add("DISSOLVE_LINES")
                    pGPProcessor.Execute("Dissolve_management", varArray, Nothing)
                    pBoundingPolyFC = pGPUtil.OpenFeatureClassFromString("in_memory\BPDissolved")
                    bDissolved = True
                Catch ex As Exception
                    pBoundingPolyFC = pGPUtil.OpenFeatureClassFromString("in_memory\BoundingPoly")
                End Try

            Else
                pBoundingPolyFC = pGPUtil.OpenFeatureClassFromString("in_memory\BoundingPoly")
            End If

        Catch ex As Exception
            ' A failed step returns Nothing, not a class that may still hold the NoData polygons.
            pBoundingPolyFC = Nothing
        Finally
            ' The layer, the IsNull raster and its temp folder are only needed while the
            ' polygons are built.
            If Not pGPProcessor Is Nothing Then
                Dim lDelNames As New List(Of String)
                lDelNames.Add("RBPoly")
                ' The undissolved class is deleted only when the dissolved one is being returned,
                ' since otherwise it is the result.
                If bDissolved Then lDelNames.Add("in_memory\BoundingPoly")
                ' sTempFolder is empty only if the failure came before the folder name was built,
                ' in which case there is no raster to remove.
                If sTempFolder <> "" Then lDelNames.Add(sTempFolder & "NR")
                Dim varDel As IVariantArray
                For Each sDelName As String In lDelNames
                    Try
                        varDel = New VarArrayClass
                        varDel.Add(sDelName)
                        pGPProcessor.Execute("Delete_management", varDel, Nothing)
                    Catch ex As Exception
                    End Try
                Next
            End If
            Try
                ' Folder removal runs even without a geoprocessor, and any error in it is ignored
                ' so cleanup never masks the result.
                If sTempFolder <> "" AndAlso Directory.Exists(sTempFolder) Then Directory.Delete(sTempFolder, True)
            Catch ex As Exception
            End Try
        End Try
        ' Returns Nothing if any step fails, otherwise the last feature class opened.
        Return pBoundingPolyFC
    End Function

#End Region

End Class
