Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' Summary description for ApToolBar.
''' </summary>
''' <remarks>The classId and interfaceId were generated for you using the registration wizard.  
''' However, ensure the values are unique to your component. 
''' You can create a new GUID by selecting Create GUID from the Tools menu. 
''' The progId is automatically generated and by convention it should be one continuous string.  RECOMMENDED:Your project name and class name separate by a dot.ClassName</remarks>
<Guid("8ea3a24d-d5a2-4606-abd8-1c04a03128d1"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.ApToolBar")> _
Public NotInheritable Class ApToolBar
  Inherits BaseToolbar

#Region "COM GUIDs"
  ' These GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "8ea3a24d-d5a2-4606-abd8-1c04a03128d1"
  ''' <summary>
  ''' The same three GUIDs also appear as literals in the Guid and ComClass attributes on the
  ''' class. All copies must change together, or the COM identity no longer matches across them.
  ''' </summary>
  Public Const InterfaceId As String = "5dd592b5-f289-499a-9e66-0b360e5c5e1e"
  Public Const EventsId As String = "aaaea01f-d888-42b8-91cb-89240d571d3e"
#End Region

#Region "COM Registration Function(s)"
  ''' <summary>
  ''' Regasm calls this during registration. ComVisible False keeps these helpers off the COM
  ''' interface.
  ''' </summary>
  <ComRegisterFunction(), ComVisibleAttribute(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)
  End Sub

  <ComUnregisterFunction(), ComVisibleAttribute(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)
  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  ''' <summary>
  ''' Required method for ArcGIS Component Category registration -
  ''' Do not modify the contents of this method with the code editor.
  ''' </summary>
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    ' The tripled braces escape to single braces, so the key reads
    ' HKEY_CLASSES_ROOT\CLSID\{8ea3a24d-...} for this class.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ' MxCommandBars files the class under the ArcMap command bar category, which is what lists
    ' it as a toolbar rather than a command.
    MxCommandBars.Register(regKey)

  End Sub
  ''' <summary>
  ''' Required method for ArcGIS Component Category unregistration -
  ''' Do not modify the contents of this method with the code editor.
  ''' </summary>
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommandBars.Unregister(regKey)

  End Sub

#End Region
#End Region

  ''' <summary>
  ''' Items appear on the toolbar in the order they are added. Each string is a ProgID and must
  ''' match a component registered under exactly that ProgID.
  ''' </summary>
  Public Sub New()

    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuTerPreProcessing")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuTerMorphology")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuWshProcessing")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuAttributeTools")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuNetworkTools")

    MyBase.AddItem("ESRI.PRIREFEN.ApUtilities.ApUtilityTools")

    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolFlowPathtracing")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolWshFPInteractive")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolPntDelineate")
    MyBase.AddItem("ESRI.PRIREFEN.WebServices.IXDEZODelineateTopo")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolBatchPointGeneration")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolAssignRelatedIdentifier")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolGlobalDelineation")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolTraceByNextDownIDAttribute")
    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.ToolMainPathTracing")

    MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdHelp")
  End Sub

#Region "Overridden Class Methods"
  Public Overrides ReadOnly Property Caption() As String
    Get
      Return "Arc Hydro Tools"
    End Get
  End Property

  ''' <summary>
  ''' Kept equal to the ProgId attribute on the class.
  ''' </summary>
  Public Overrides ReadOnly Property Name() As String
    Get
      Return "ESRI.PRIREFEN.ArcHydroTools.ApToolBar"
    End Get
  End Property

#End Region
End Class
