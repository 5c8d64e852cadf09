' Provides an ArcMap command that strips all joins from the "ModelGrid" polygon layer, reapplies
' its renderer from a layer file and redraws the map. OnCreate keeps the application and document
' when the hook is an ArcMap application, and OnClick reloads the document, focus map and active
' view on every click before calling ClearJoinWp. ClearJoinWp asks the ApFramework program manager
' to resolve the layer and then passes the result to ClearJoinWk. ClearJoinWk relies on the m_doc
' and m_activeView fields that OnClick set just before it.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System

<Guid("1F98BA87-F1B4-4A13-BE15-5EDAE93854DC")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class ClearDisplay
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "1F98BA87-F1B4-4A13-BE15-5EDAE93854DC"
    Public Const InterfaceId As String = "F69BDDEA-C8A6-41CF-B997-E4662232DD49"
    Public Const EventsId As String = "A9B41E37-948E-4C02-87B7-1E28A5F70192"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As ESRI.ArcGIS.Carto.IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_helpTopic As String


    Public Sub New()
        Try
            m_caption = "Clear Display"
            m_category = "MiviBex"
            m_message = "Clear Display"
            m_toolTip = "Clear Display"
            m_name = "ClearDisplay"
            m_helpTopic = m_caption
            ' The bitmap is read from an embedded resource; if it cannot be loaded, the catch
            ' shows a warning and the command is still constructed with the captions already
            ' assigned.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.MiviBex.ArcView_switch_selection.bmp"))
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Fields are only filled for an ArcMap hook; for any other hook m_app stays Nothing,
            ' so OnClick's first line throws into its own Catch.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_helpFile = ApConfig.helpFileName
                ' The topic starts as the caption set in the constructor and is rewritten here, so
                ' the constructor must run first.
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
                m_helpID = 175
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ClearJoin creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document, map and view are fetched again on each click because the focus map can
            ' change between clicks, and ClearJoinWk redraws through these fields.
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, ESRI.ArcGIS.Carto.IActiveView)
            m_mouseCursor = New MouseCursor

            ' A silent value of 0 means any message returned by ClearJoinWk is shown to the user.
            ClearJoinWp(silent:=0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ClearJoin activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property


#Region "Wrappers"
    Private Sub ClearJoinWp(ByVal silent As Integer)

        Dim msg As String
        Try

            ' The program manager is the framework's shared entry point; every later call here
            ' goes through it, so the method stops early when it is absent.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If


            'check for input layers
            '
            Dim apLayers As New ApLayers
            ' The layer is requested with E_CanNotCreate, so it must already exist as a simple
            ' polygon feature layer in the map.
            Dim layer As ApLayer = apLayers.Create("ModelGrid", True,
                                                  ApLayer.ApLayerType.FeatureLayer,
                                                  ApLayer.ApLayerCreation.E_CanNotCreate,
                                                  Nothing,
                                                  esriGeometryType.esriGeometryPolygon,
                                                  esriFeatureType.esriFTSimple, False)
            apLayers.Add(layer, layer.TagName)

            'get the data
            Dim vars As New dCollection
            ' Each value is stored under a key read from the framework's resource strings, so the
            ' program manager looks parameters up by those keys, not by position.
            vars.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            vars.Add(ApConfig.AppPath + ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            vars.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            vars.Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            vars.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            vars.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))

            vars = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, vars)
            If vars Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msg)
            End If
            ' The returned collection holds the resolved layers at index 0 and, when they could
            ' not be resolved, an ApError at index 1.
            apLayers = CType(vars.GetValue(0), ApLayers)

            If apLayers Is Nothing Then

                Dim apError As ApError = CType(vars.GetValue(1), ApError)
                If apError IsNot Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    ' An error whose message is "20000" is treated as a cancelled operation and
                    ' ends quietly; an absent error also ends without a message.
                    If apError.Message <> CStr(20000) Then 'Operation Cancelled
                        msg = apError.ToString & " " & msg
                        Throw New ApplicationException(msg)
                    End If
                End If
            Else

                If apLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(msg)
                End If
                Dim retmsg As String = ""
                ClearJoinWk(apLayers, m_caption, retmsg)
                ' With silent set to 0, a non-empty retmsg, such as the exception text captured by
                ' ClearJoinWk, appears in an information box.
                If (silent = 0) Then
                    If Not retmsg = "" Then
                        MsgBox(retmsg, MsgBoxStyle.Information, m_caption)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "DisplayTotalWp")
        End Try


    End Sub

    ''' <summary>
    ''' Failures are not thrown to the caller; the full exception text is placed in msgReturn
    ''' instead.
    ''' </summary>
    Public Function ClearJoinWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Try

            Dim modelGrid As IFeatureLayer = CType(apLayers.GetApLayerByTagName("ModelGrid").pLayer, IFeatureLayer)

            'Removes any and all joins on layer
            ApConfigIXDEZO.RemoveAllJoinsLayer(modelGrid)
            '' set renderer 
            ApConfigIXDEZO.setLayerRenderer(modelGrid, ApConfig.AppPath + "lyrfiles\ModelGrid.lyr", Nothing, "")

            ''redraw
            m_doc.UpdateContents()
            ' UpdateContents refreshes the table of contents, and Refresh repaints the map so the
            ' renderer change becomes visible.
            m_activeView.Refresh()

        Catch ex As Exception
            msgReturn = ex.ToString()
        End Try

    End Function
#End Region

End Class
