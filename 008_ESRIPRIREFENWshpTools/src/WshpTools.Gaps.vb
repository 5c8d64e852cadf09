''' <summary>
''' Names the pieces of this library use but that no piece declared: layer and field names of
''' ApConfig, status and debug codes, and three helpers of ExtractParams.
''' </summary>
Partial Public Class ApConfig
    Public Const FN_GRIDID As String = "GRIDID"
    Public Const FN_GRIDCODE As String = "gridcode"
    Public Const FN_FROM_NODE As String = "FROM_NODE"
    Public Const FN_TO_NODE As String = "TO_NODE"
    Public Const FN_HUCFIELD As String = "Name"
    Public Const FN_LayerName As String = "LayerName"
    Public Const FN_ValidCount As String = "ValidCount"
    Public Const FN_NAME As String = "NAME"
    Public Const FN_ELEV As String = "ELEV"
    Public Const FN_ELEV10 As String = "ELEV10"
    Public Const FN_ELEV85 As String = "ELEV85"
    Public Const FN_SLP1085 As String = "SLP1085"
    Public Const FN_SLP1085FM As String = "SLP1085FM"
    Public Const LN_THIESSENPOLY As String = "ThiessenPoly"
    Public Const LN_FUNCTIONALPATCH As String = "FunctionalPatch"
    Public Const LN_FITGRID As String = "FITGRID"
    Public Const LN_EFMUnitPATCH As String = "UnitPatch"
    Public Const LN_EFMCENTROID As String = "EFMCENTROID"
    Public Const LN_CUPOLYGON As String = "CUPolygon"
End Class

Partial Public Class ExtractParams
    ''' <summary>The z-factor of the dataset (z unit over xy unit); False when its units are not set.</summary>
    Public Function GetDatasetZFactor(ByVal pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByRef dZFactor As Double, Optional ByRef strMsg As String = "") As Boolean
        Dim dXY As Double
        Return ApConfig.getDatasetLinearUnitConv(pGeoDataset, ApConfigBasic.OtherUnit.Meter, dXY, dZFactor, strMsg)
    End Function

    ''' <summary>The factor from meters to the unit named by sUnits (MI, KM, FT, IN, MM, CM, M); False for another name.</summary>
    Public Function GetUnitConv(ByVal sUnits As String, ByRef dFactor As Double, Optional ByRef strErrMsg As String = "") As Boolean
        Dim eUnit As ApConfigBasic.OtherUnit
        If Not UnitFromName(sUnits, eUnit) Then
            strErrMsg = "Unknown unit " & sUnits
            Return False
        End If
        dFactor = ApConfigBasic.Meter2OtherUnit(eUnit)
        Return True
    End Function

    ''' <summary>
    ''' dFactor: the factor from the dataset's map unit to the unit named by sOutputUnit;
    ''' dLineToRasterFactor: its z-factor. False when the unit name or the dataset's units are unknown.
    ''' </summary>
    Public Function GetDatasetLinearUnitConv(ByVal pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByVal sOutputUnit As String, ByRef dLineToRasterFactor As Double, Optional ByRef dFactor As Double = 1, Optional ByRef sError As String = "", Optional ByRef sZUnitMsg As String = "") As Boolean
        Dim eUnit As ApConfigBasic.OtherUnit
        If Not UnitFromName(sOutputUnit, eUnit) Then
            sError = "Unknown unit " & sOutputUnit
            Return False
        End If
        Return ApConfig.getDatasetLinearUnitConv(pGeoDataset, eUnit, dFactor, dLineToRasterFactor, sError, sZUnitMsg)
    End Function

    Private Shared Function UnitFromName(ByVal sUnits As String, ByRef eUnit As ApConfigBasic.OtherUnit) As Boolean
        Select Case UCase(Trim(sUnits))
            Case "MI", "MILE", "MILES", "SQMI" : eUnit = ApConfigBasic.OtherUnit.Mile
            Case "KM", "KILOMETER", "KILOMETERS", "SQKM" : eUnit = ApConfigBasic.OtherUnit.Kilometer
            Case "FT", "FOOT", "FEET", "SQFT" : eUnit = ApConfigBasic.OtherUnit.Foot
            Case "IN", "INCH", "INCHES" : eUnit = ApConfigBasic.OtherUnit.Inch
            Case "MM", "MILLIMETER", "MILLIMETERS" : eUnit = ApConfigBasic.OtherUnit.Millimeter
            Case "CM", "CENTIMETER", "CENTIMETERS" : eUnit = ApConfigBasic.OtherUnit.Centimeter
            Case "M", "METER", "METERS", "SQM" : eUnit = ApConfigBasic.OtherUnit.Meter
            Case Else : Return False
        End Select
        Return True
    End Function
End Class

''' <summary>Return codes of the parameter operators: 0 success, 1 failure.</summary>
Public Enum APFunctions
    emSucceed = 0
    emFailed = 1
End Enum

''' <summary>Return codes of the parameter operators: 0 success, 1 failure.</summary>
Public Enum esriprocStatus
    esriProcessSucceeded = 0
    esriProcessFailed = 1
End Enum

''' <summary>Return codes of the collection fillers: 0 done, 1 cancelled.</summary>
Public Enum esriStatus
    esriOK = 0
    esriCancel = 1
End Enum

''' <summary>Keys of the web-service parameter tables.</summary>
Public Enum EnumApHydroParam
    RETURNCODE
    RETURNMSG
End Enum

Public Enum EnumWshdParam
    NetworkName
End Enum

Public Enum enumGDBFeatureClassNames
    GlobalWatershedPoint
End Enum

''' <summary>Bits of the debug level (WebDebug / ApDebug): 1 basic timings, 2 data-source details.</summary>
<Flags()> Public Enum EnumDebugLevel
    Basic = 1
End Enum

<Flags()> Public Enum EnumDSCode
    Basic = 1
    Advanced = 2
End Enum

<Flags()> Public Enum Message_Type
    Msg_DebugString = 1
    Msg_DS = 2
End Enum

<Flags()> Public Enum DebugFlagOptions
    Debug_Ds = 2
End Enum

Public Class ApStringConst
    <Flags()> Public Enum DebugOption
        printDebugInfo = 1
        printLogInfo = 2
    End Enum
End Class

''' <summary>Helpers the pieces call unqualified.</summary>
Public Module WshpHelpers
    Public Sub Sleep(ByVal lMilliseconds As Integer)
        Threading.Thread.Sleep(lMilliseconds)
    End Sub

    Public Function DoesFileExist(ByVal sFileName As String) As Boolean
        Return ApConfigWork.DoesFileExist(sFileName)
    End Function
End Module

''' <summary>How a field takes nulls; esriNullAlwaysAllowed sets AllowNull.</summary>
Public Enum esriFieldUsage
    esriNullAlwaysAllowed = 1
End Enum

''' <summary>Bits of ApConfigBasic.ProgDebugLevel: 1 logs timings.</summary>
<Flags()> Public Enum DType
    timing = 1
End Enum

''' <summary>How the layer form is used: none, or a selection of base layers.</summary>
Public Enum ApUsage
    ApNone = 0
    ApSelectiveBase = 1
End Enum

''' <summary>Tool names as the configuration's ApFunction nodes carry them.</summary>
Public Enum EnumToolNames
    GlobalPointDelineation
End Enum
