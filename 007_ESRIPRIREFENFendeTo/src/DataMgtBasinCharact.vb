' An ArcMap "Data Management" command that, after checking that the document is saved and
' configuration loads, reads the CONTROLLAYERS layer list configured for
' DataManagementBasinCharacteristics. It marks each layer as input that may be null, then hands
' the list and the caption to HMSConfig.FindLayers. Errors are shown in a message box, except
' those whose message is "20000".
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

''' <summary>
''' These GUID constants are the command's COM identities; changing them changes its registration.
''' </summary>
<ComClass(DataMgtBasinCharact.ClassId, DataMgtBasinCharact.InterfaceId, DataMgtBasinCharact.EventsId)> _
Public Class DataMgtBasinCharact
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"

    Public Const ClassId As String = "1F840283-4695-4907-AEA5-8F944A225866"
    Public Const InterfaceId As String = "CDF19D3D-C95D-4C68-BD16-3D28FEE7E7C8"
    Public Const EventsId As String = "D9F39FEC-22A5-4999-9164-0BFDE5755E29"

#End Region

#Region "Member Variables"

    Private m_app As IApplication

    Private m_helpTopic As String

#End Region

#Region "Boilerplate Methods"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "_DataMgtBasinProc Implementations"

    ''' <summary>
    ''' Sets captions and name, loads configuration, and resolves the help topic, which is finally
    ''' set to a fixed value.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_bitmap = Nothing

        MyBase.m_category = HMSConfig.ToolsCategory

        MyBase.m_caption = "Data Management"
        MyBase.m_message = "Data Management Basin Characteristics"
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption

        'init: extract from BrinoDor configuration file 
        initConfig("BrinoDor.xml", False, "Ap", 0, "")
        MyBase.m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DataManagementBasinCharacteristics", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.RKEY_ECC_HelpTopic), "", "")
        m_helpTopic = CStr(IIf(m_helpTopic = "", MyBase.m_message, m_helpTopic))

        'fix the help topic, since it's the same for all tools
        m_helpTopic = "Data Management"

    End Sub

    ''' <summary>
    ''' Each click repeats the saved-document check and the configuration load before the layer
    ''' lookup.
    ''' </summary>
    Public Overloads Overrides Sub OnClick()
        Try
            Dim exMsg As String = ""

            'make sure current document is saved
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMsg, MsgBoxStyle.Information, MyBase.m_caption)
                Exit Sub
            End If

            'init: extract from BrinoDor configuration file 
            If Not initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMsg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMsg, MsgBoxStyle.Information, MyBase.m_caption)
                Exit Sub
            End If

            'get the apLayers from the configuration file
            Dim apLayerNode As Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "DataManagementBasinCharacteristics", "ApLayers[@TagName='CONTROLLAYERS']", "", "")

            ' Without that node the command ends silently.
            If apLayerNode IsNot Nothing Then
                Dim pApLayers As ApLayers = ApConfigWork.apProgMgr.GetApLayers(apLayerNode, "TagName")

                ' Every layer is made optional input before the search.
                For Each apLayer As ApLayer In pApLayers.Values
                    apLayer.ForInput = True
                    apLayer.AllowNull = True
                Next

                'search for necessary layers
                Dim boundaryLayerName As String
                HMSConfig.FindLayers(pApLayers, MyBase.m_caption, boundaryLayerName)
            End If

        Catch ex As Exception
            ' A case-insensitive match on "20000" suppresses the message box, so that message ends
            ' the command quietly.
            If StrComp(ex.Message, "20000", vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, MyBase.m_caption)
            End If
        Finally
        End Try
    End Sub


#End Region

End Class
