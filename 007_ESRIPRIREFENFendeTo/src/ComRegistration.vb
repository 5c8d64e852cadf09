' The registration of the commands and tools whose files carry none: each is added to the ArcMap
' commands category (MxCommands), as every other command of this part registers itself, so that the
' toolbar and menus that name them can create them.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs

Partial Public Class BackgroundMap
    ''' <summary>
    ''' When the assembly is registered for COM, the runtime calls this Shared method with the
    ''' registry key of the class's CLSID entry. ComVisible(False) keeps the method out of the
    ''' class's own COM interface. The method must stay Shared and take one String so the runtime
    ''' can find and call it.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        ' MxCommands.Register adds the class named by regKey to the ArcMap commands component
        ' category. Without this call the class is still a registered COM class, but ArcMap does
        ' not list it, so a toolbar or menu that names it cannot create it.
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Runs when the assembly is unregistered and receives the same kind of regKey. It must mirror
    ''' RegisterCommand, or the category entry outlives the class it points to.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        ' Removes the class from the same category that Register added it to. Unregistering from a
        ' different category would leave a stale MxCommands entry after the assembly is removed.
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class BasinMerge
    ''' <summary>
    ''' Same pair as BackgroundMap. The class is partial, so a second method marked
    ''' ComRegisterFunction in any of its parts would make COM registration of the type fail; this
    ''' must stay the class's only registration pair.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Keep this paired with RegisterCommand above. If one of the two is dropped, registering and
    ''' unregistering stop being symmetric for this class.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class BasinSplit
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class BatchPointsDelineate
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class CNLagMethod
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class CreateHMSProject
    ''' <summary>
    ''' Registration runs separately for each COM class and passes each one its own regKey. That is
    ''' why the pair is repeated on every class rather than written once for all of them.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        ' The category is what makes the command creatable by name from ArcMap's customize lists
        ' and toolbars. Registering it under a different category would hide it from places that
        ' expect an ArcMap command.
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class DataMgtBasinCharact
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class DataMgtBasinProcessing
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class DataMgtHMS
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class DataMgtHydroParams
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class DataMgtProjectSetup
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class DataMgtTerrainPreprocessing
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class DistributedBasinModel
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class ExportShapeFiles
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class GageWeights
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class GridCellFile
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class GridCellProcessing2
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class HMSCheckData
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class HMSElementList
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class HMSLegend
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class HMSLegendRegular
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class HMSSchematicTopo
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class Help
    ''' <summary>
    ''' Registered through the same category as the other commands. ArcMap only offers what is in
    ''' the category, so this class would not appear there if the pair were removed.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class ImportBasinFile
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class ImportBatchPoints
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class InverseDistance
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class LayerSetup
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class LongestFpInteractive
    ''' <summary>
    ''' Like the other entries here, this class goes into MxCommands. A category is only a registry
    ''' grouping, so the same call serves plain buttons and interactive tools alike.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class LumpedBasinModel
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class MapToHMSUnits
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class MuskingumCunge
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class PrepareDataForModelExport
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class RemoveProject
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class RiverMerge
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class SpecifiedHyetograph
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class TR55ExportTt
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class TR55Segments
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class TR55SegmentsParam
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
End Class

Partial Public Class TerrainPreprocessing
    ''' <summary>
    ''' Last pair in the file. Classes are registered independently of each other, so their order
    ''' here does not matter. A new command without its own registration pair in some part of its
    ''' class is not added to the category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterCommand(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterCommand(ByVal regKey As String)
        ' Unregistering is per class too. Removing the assembly without this call leaves
        ' TerrainPreprocessing listed in the category.
        MxCommands.Unregister(regKey)
    End Sub
End Class
