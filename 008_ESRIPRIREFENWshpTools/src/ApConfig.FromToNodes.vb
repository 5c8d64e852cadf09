' Makes sure a feature class has filled-in from/to node fields, and trims polylines by distance.
' The node method runs geoprocessing tools through one GeoProcessor: it adds any missing node
' field, or else counts features with a null node value. When a field was added or nulls were
' found, it hands the node fields to ApHydro.ApConfig.SetFromToNodeDict. The polyline method cuts
' a subcurve by distance along the line.
Imports System
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork


Partial Public Class ApConfig
  Inherits ESRI.PRIREFEN.ApFramework.ApConfigWork
  ''' <summary>
  ''' Returns True unless an exception is raised; failures inside the geoprocessing calls or
  ''' SetFromToNodeDict come back as False, not as an exception.
  ''' </summary>
  Public Shared Function MakeSureFromToNodeIsSet(ByVal pFC As IFeatureClass, _
                                                Optional ByVal FromNodeField As String = "FROM_NODE", _
                                                Optional ByVal ToNodeField As String = "TO_NODE") As Boolean
    Dim rslt As Boolean = True
    Dim fieldAdded As Boolean

    Dim fromFldIdx, toFldIdx As Integer
    Dim GP As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = Nothing
    Dim AddToMap As Boolean
    Dim oldOverwrite As Boolean


    Try
      Dim gpUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
      GP = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
      Dim varArr As IVariantArray = New ESRI.ArcGIS.esriSystem.VarArray

      ' The caller's OverwriteOutput and AddOutputsToMap settings are saved here and put back in
      ' Finally, so the temporary layer can be overwritten without being added to a map.
      oldOverwrite = GP.OverwriteOutput
      AddToMap = GP.AddOutputsToMap
      GP.AddOutputsToMap = False
      GP.OverwriteOutput = True

      varArr = New ESRI.ArcGIS.esriSystem.VarArray
      ' An empty field name falls back to the class constants, not to the optional defaults.
      If FromNodeField = "" Then FromNodeField = FN_FROM_NODE
      If ToNodeField = "" Then ToNodeField = FN_TO_NODE

      fromFldIdx = pFC.Fields.FindField(FromNodeField)
      toFldIdx = pFC.Fields.FindField(ToNodeField)

      ' A missing field is added as a nullable LONG; the empty strings skip AddField's optional
      ' arguments.
      If fromFldIdx < 0 Then
        varArr = New ESRI.ArcGIS.esriSystem.VarArray
        varArr.Add(pFC)
        varArr.Add(FromNodeField)
        varArr.Add("LONG")
        varArr.Add("")
        varArr.Add("")
        varArr.Add("")
        varArr.Add("")
        varArr.Add("NULLABLE")
        varArr.Add("")

        GP.Execute("AddField_management", varArr, Nothing)
        fieldAdded = True
      End If

      If toFldIdx < 0 Then
        varArr = New ESRI.ArcGIS.esriSystem.VarArray
        varArr.Add(pFC)
        varArr.Add(ToNodeField)
        varArr.Add("LONG")
        varArr.Add("")
        varArr.Add("")
        varArr.Add("")
        varArr.Add("")
        varArr.Add("NULLABLE")
        varArr.Add("")

        GP.Execute("AddField_management", varArr, Nothing)
        fieldAdded = True
      End If

      ' With the default names the where clause reads "( FROM_NODE is Null ) or ( TO_NODE is Null
      ' )", so the layer holds only features with at least one null node.
      If Not fieldAdded Then
        Dim whr As String = "( " & FromNodeField & " is Null ) or ( " & ToNodeField & " is Null )"
        Dim layer As String = "FCHASNULL"
        Dim gpRslt As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult

        varArr = New ESRI.ArcGIS.esriSystem.VarArray
        varArr.Add(pFC)
        varArr.Add(layer)
        varArr.Add(whr)
        GP.Execute("MakeFeatureLayer_management", varArr, Nothing)

        varArr = New ESRI.ArcGIS.esriSystem.VarArray
        varArr.Add(layer)

        gpRslt = GP.Execute("GetCount_management", varArr, Nothing)

        ' If the count text does not parse, the nodes are rebuilt anyway; a count of "3" rebuilds,
        ' "0" does not.
        s = gpRslt.GetOutput(0).GetAsText()
        If Not Integer.TryParse(s, i) Then
          fieldAdded = True
        Else
          If i > 0 Then
            fieldAdded = True
          End If
        End If
      End If

      If fieldAdded Then
        s = ""
        ApHydro.ApConfig.SetFromToNodeDict(pFC, FromNodeField, ToNodeField, s, "0.000000")
      End If

    Catch ex As System.Exception
      rslt = False
    Finally
      If Not GP Is Nothing Then
        GP.AddOutputsToMap = AddToMap
        GP.OverwriteOutput = oldOverwrite
      End If

    End Try

    Return rslt

  End Function

  ''' <summary>
  ''' opType 0 trims byDist from both ends, 1 from the start only, and 2 from the end only.
  ''' </summary>
  Public Shared Function shrinkPolyLine(ByVal pPolyline As IPolyline, _
                                        ByVal byDist As Double, _
                                        Optional ByVal opType As Integer = 0) As ESRI.ArcGIS.Geometry.IPolyline
    Dim pNPolyline As ESRI.ArcGIS.Geometry.IPolyline
    Dim oldTotal As Double
    Dim newTotal As Double
    Dim zeroOffset As Double = 0.0#

    Try

      pNPolyline = New Polyline

      oldTotal = pPolyline.Length

      ' Any other opType leaves both distances at 0, so the subcurve runs from 0 to 0.
      Select Case opType
        Case 0
          newTotal = oldTotal - byDist
          zeroOffset = byDist
        Case 1
          zeroOffset = byDist
          newTotal = oldTotal
        Case 2
          zeroOffset = 0.0#
          newTotal = oldTotal - byDist
      End Select
      ' For a length of 100 and byDist 10, opType 0 keeps 10 to 90, a length of 80.
      pPolyline.GetSubcurve(zeroOffset, newTotal, False, pNPolyline)

    Catch ex As System.Exception
      ' On any error the input polyline object itself is returned, not a copy.
      pNPolyline = pPolyline
    End Try
    Return pNPolyline

  End Function
End Class
