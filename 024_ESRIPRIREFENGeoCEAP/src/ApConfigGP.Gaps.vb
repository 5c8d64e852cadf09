''' <summary>
''' The location types ApConfigGP compares with ApProgworkMgr.GetLocationType: the LocationType
''' entry of the configuration gives 0 for a personal geodatabase (.mdb) and 1 for a file
''' geodatabase (.gdb); a missing entry reads as 0.
''' </summary>
Public Enum WorkspaceType
    MAPX7 = 0
    FileGDB = 1
End Enum

''' <summary>Raster locations: 0 a folder beside the document, 1 a file geodatabase.</summary>
Public Enum RasterWorkspaceType
    ESRI_RasterFolder = 0
    ESRI_FileGDBWorkspace = 1
End Enum
