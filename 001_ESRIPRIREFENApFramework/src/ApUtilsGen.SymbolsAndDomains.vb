' Provides ArcObjects helpers that build simple line and fill symbols and RGB colors, find layers
' by name or flatten a map's layer tree into a list, and read coded and range domains into a
' dCollection that feeds late-bound combo boxes, text boxes and tooltips. Other helpers check
' typed values and date strings, redraw screen areas under temporary graphics, and settle an open
' edit session. ReturnCodedDomain and ReturnRangeDomain fill the dCollection that AddtoCombo,
' AddtoCheck, TextCheck and SetTxtToolTip read; the range helpers share the keys "Min" and "Max".
' GetLayersInMap passes each group layer to the recursive GetLayers, and the two share one list
' and one nesting counter. The Erase routines turn a pixel count into map units through
' GetSizeOfOnePixel before refreshing.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

   ''' <summary>
   ''' Each argument is applied only when supplied, so a missing one keeps the SimpleLineSymbol
   ''' default. The arguments are late-bound Objects. A value that a property rejects raises an
   ''' error, which is caught, and the result becomes Nothing rather than a partly built symbol.
   ''' </summary>
   Public Function CreateSimpleLineSymbol(Optional ByVal yourColor As Object = Nothing, Optional ByVal yourStyle As Object = Nothing, Optional ByVal yourWidth As Object = Nothing) As ISimpleLineSymbol
      Try
         CreateSimpleLineSymbol = New SimpleLineSymbol
         If Not IsNothing(yourColor) Then CreateSimpleLineSymbol.Color = yourColor
         If Not IsNothing(yourStyle) Then CreateSimpleLineSymbol.Style = yourStyle
         If Not IsNothing(yourWidth) Then CreateSimpleLineSymbol.Width = yourWidth
      Catch ex As Exception
         CreateSimpleLineSymbol = Nothing
      End Try
   End Function

   ''' <summary>
   ''' Works like CreateSimpleLineSymbol: only supplied arguments are applied, and any failure
   ''' returns Nothing. The outline is expected to be a line symbol, such as one from
   ''' CreateSimpleLineSymbol.
   ''' </summary>
   Public Function CreateSimpleFillSymbol(Optional ByVal yourColor As Object = Nothing, Optional ByVal yourOutLine As Object = Nothing, Optional ByVal yourStyle As Object = Nothing) As ISimpleFillSymbol
      Try
         CreateSimpleFillSymbol = New SimpleFillSymbol
         If Not IsNothing(yourColor) Then CreateSimpleFillSymbol.Color = yourColor
         If Not IsNothing(yourStyle) Then CreateSimpleFillSymbol.Style = yourStyle
         If Not IsNothing(yourOutLine) Then CreateSimpleFillSymbol.Outline = yourOutLine
      Catch ex As Exception
         CreateSimpleFillSymbol = Nothing
      End Try
   End Function

   ''' <summary>
   ''' Component values pass through unchecked; RGB components are normally 0 to 255. Dithering is
   ''' switched on for every color made here.
   ''' </summary>
   Public Function GetRGBColor(ByVal yourRed As Integer, ByVal yourGreen As Integer, ByVal yourBlue As Integer) As IRgbColor
      GetRGBColor = New RgbColor
      GetRGBColor.Red = yourRed
      GetRGBColor.Green = yourGreen
      GetRGBColor.Blue = yourBlue
      GetRGBColor.UseWindowsDithering = True
   End Function

   ''' <summary>
   ''' Searches the top-level layers and one level inside group layers, and returns the first valid
   ''' layer whose name matches, or Nothing. A group nested inside a group is compared only by its
   ''' own name, and its contents are not searched. In case-insensitive mode both sides are
   ''' upper-cased, so "roads" finds "ROADS".
   ''' </summary>
   Public Function GetpLayerByName(ByRef pMap As IMap, ByVal LayerName As String, Optional ByVal bCaseSensitive As Boolean = False) As ILayer
      Dim j As Short
      Dim pLayer As ILayer, pTempLayer As ILayer, pLayerReturn As ILayer
      Dim strLayerName As String
      Dim pCompositeLayer As ICompositeLayer
      Dim m As Short
      Dim Found As Boolean = False

      If bCaseSensitive = False Then LayerName = UCase(LayerName)
      pLayerReturn = Nothing
      For j = 0 To pMap.LayerCount - 1
         pLayer = pMap.Layer(j)
         If Not pLayer.Valid Then Continue For
         ' A top-level group layer is never matched by its own name; only its direct children are
         ' compared.
         If TypeOf pLayer Is IGroupLayer Then
            pCompositeLayer = pLayer
            For m = 0 To pCompositeLayer.Count - 1
               pTempLayer = pCompositeLayer.Layer(m)
               If Not pTempLayer.Valid Then Continue For
               strLayerName = pTempLayer.Name
               If bCaseSensitive = False Then strLayerName = UCase(strLayerName)
               If strLayerName = LayerName Then
                  pLayerReturn = pTempLayer
                  Found = True
                  Exit For
               End If
            Next m
            ' Found is set only inside a group, so this exits the outer loop as soon as a child
            ' matched and keeps the first hit in map order.
            If Not Found Then Continue For
            Exit For
         Else
            strLayerName = pLayer.Name
            If bCaseSensitive = False Then strLayerName = UCase(strLayerName)
            If strLayerName = LayerName Then
               pLayerReturn = pLayer
               Exit For
            End If
         End If
      Next j
      GetpLayerByName = pLayerReturn
   End Function

   ''' <summary>
   ''' Returns the valid top-level non-group layers in map order, with each group's contents
   ''' expanded in place through GetLayers. If an exception occurs, the layers gathered up to that
   ''' point are returned.
   ''' </summary>
   Public Function GetLayersInMap(pMap As IMap) As List(Of ILayer)
      Dim l As Long
      Dim pLayer As ILayer
      Dim iRecCount As Integer
      Dim i As Integer
      Dim lTemp As Integer
      Dim iGroupLoops As Integer
      iRecCount = 0
      iGroupLoops = 0

      GetLayersInMap = New List(Of ESRI.ArcGIS.Carto.ILayer)
      Try
         For i = 0 To pMap.LayerCount - 1
            pLayer = pMap.Layer(i)
            If Not pLayer.Valid Then Continue For
            If TypeOf pLayer Is IGroupLayer Then
               ' iGroupLoops goes in ByRef and GetLayers increases it for each nested group. A
               ' negative result is only logged, and the layers gathered so far are kept.
               lTemp = GetLayers(pLayer, GetLayersInMap, iGroupLoops)
               If lTemp < 0 Then write2Log("GetLayersInMap,-4796 " & lTemp, False)
            Else
               GetLayersInMap.Add(pLayer)
               ' iRecCount counts only layers added directly at top level; for group contents,
               ' only the sign of the value GetLayers returns is checked.
               iRecCount += 1
            End If
         Next i
      Catch ex As Exception
         write2Log("GetLayersInMap,- " & ex.ToString, False)
      End Try
   End Function

   ''' <summary>
   ''' Appends the valid leaf layers of a composite layer to lLayers and returns how many leaves it
   ''' added, or -1 once the nesting limit is reached anywhere below. iLoops is shared ByRef and
   ''' grows by one for every nested group entered, and it never shrinks. It therefore limits the
   ''' total number of nested groups visited across the whole walk, not only the depth. Example: a
   ''' group holding two layers and a subgroup of three returns 5 and raises iLoops by 1.
   ''' </summary>
   Public Function GetLayers(ByVal pLayer As ICompositeLayer, ByRef lLayers As List(Of ILayer), ByRef iLoops As Integer) As Integer

      Dim mCount As Integer
      Dim j As Short
      Dim pTempLayer As ILayer
      Dim lSub As Integer
      GetLayers = 0
      Try
         ' Once more than 30 nested groups have been visited, this returns -1 without adding
         ' anything from this composite.
         If iLoops > 30 Then
            GetLayers = -1
            Exit Try
         End If
         Dim jCompositeLayer As ICompositeLayer = pLayer
         mCount = jCompositeLayer.Count
         ' A composite that is also a map server layer is added itself before its children but is
         ' not counted in the return value.
         If TypeOf jCompositeLayer Is IMapServerLayer Then lLayers.Add(jCompositeLayer)
         For j = 0 To mCount - 1
            pTempLayer = jCompositeLayer.Layer(j)
            If Not pTempLayer.Valid Then Continue For
            If TypeOf pTempLayer Is IGroupLayer Then
               iLoops += 1
               lSub = GetLayers(pTempLayer, lLayers, iLoops)
               ' After any branch returns -1 the result stays -1, but later leaves and branches
               ' are still appended to lLayers.
               If lSub < 0 Or GetLayers < 0 Then
                  GetLayers = -1
               Else
                  GetLayers += lSub
               End If
            Else
               lLayers.Add(pTempLayer)
               ' Leaves are counted only while no error has been flagged.
               If GetLayers >= 0 Then GetLayers += 1
            End If
         Next
      Catch ex As Exception
         write2Log("GetLayers,-4412 " & ex.ToString, False)
      End Try
   End Function

   ''' <summary>
   ''' Returns map units per screen pixel: the visible extent's width divided by the device frame's
   ''' width in pixels. Example: a view 5000 map units wide drawn in a 1000-pixel frame gives 5. The
   ''' value holds only for the current extent and window size, and the Erase routines compute it
   ''' just before use.
   ''' </summary>
   Public Function GetSizeOfOnePixel(ByRef pMap As IMap) As Double
      Dim pDT As IDisplayTransformation
      Dim lScreenSize As Integer

      pDT = CType(pMap, IActiveView).ScreenDisplay.DisplayTransformation
      ' size of a displayed pixel
      With pDT.DeviceFrame
         lScreenSize = .right - .left
      End With
      GetSizeOfOnePixel = pDT.VisibleBounds.Width / lScreenSize
   End Function

#Region "coded domain"

   ''' <summary>
   ''' Looks up the named domain in the workspace that holds the layer's feature class. It copies
   ''' every code into a new dCollection, passing the coded value and its description name to
   ''' SetValue. AddtoCombo later reads the names through ReturnKeys and the values through
   ''' GetValueString. Errors are not caught here, so a failed lookup or cast reaches the caller.
   ''' </summary>
   Public Function ReturnCodedDomain(ByRef pFeatLayer As IFeatureLayer, sDomainName As String) As dCollection
      Dim fieldName As String
      Dim pDomain As ICodedValueDomain
      Dim j As Integer
      Dim Index As Integer
      Dim CodeName As String, CodeValue As String


      ReturnCodedDomain = Nothing
      fieldName = sDomainName
      pDomain = CType(CType(pFeatLayer.FeatureClass, IDataset).Workspace, IWorkspaceDomains).DomainByName(fieldName)

      Index = 0
      ReturnCodedDomain = New dCollection
      For j = 0 To pDomain.CodeCount - 1
         CodeValue = pDomain.Value(j)
         CodeName = pDomain.Name(j)

         ReturnCodedDomain.SetValue(CodeValue, CodeName)
      Next j
   End Function

   '   Status: Working
   '   Purpose: Add the items into the combo box
   '            The key is the CodeName and Value is the codeValue  
   '   Revisions: 
   '11/01/2013 Revise it to the generalization version
   Public Function AddtoCombo(ByRef dCol As dCollection, ByRef cboBox As Object, Optional bUseKey As Boolean = True, Optional sDefaultValue As String = "") As Boolean
      AddtoCombo = True
      Dim lst As List(Of String)
      Dim CodeName As String, CodeValue As String
      Dim i As Integer
      Dim j As Integer
      Dim s As String
      '---------------------------------------------
      'Combo Add Item'
      i = 1

      Try
         lst = dCol.ReturnKeys

         For j = 0 To lst.Count - 1
            CodeName = lst(j)
            If bUseKey Then
               cboBox.AddItem(CodeName)
            Else
               CodeValue = dCol.GetValueString(CodeName, "")
               cboBox.AddItem(CodeValue)

            End If

         Next

         If cboBox.ListCount > 0 Then
            If sDefaultValue = "" Then
               cboBox.ListIndex = 0
            Else
               CboSetText(cboBox, sDefaultValue, False, False)
            End If
         End If
         AddtoCombo = True
      Catch ex As Exception
         AddtoCombo = False
      End Try


   End Function

#End Region

#Region "range domain"

   '10/31/2013 ReturnCodedDomainminValue & maxValue with DCollection
   Public Function ReturnRangeDomain(ByRef pFeatLayer As IFeatureLayer, ByRef sDomainName As String) As dCollection
      Dim fieldName As String
      Dim pDomain As IRangeDomain
      Dim minValue As Integer, maxValue As Integer
      Dim j As Integer
      Dim Index As Integer


      ReturnRangeDomain = Nothing

      fieldName = sDomainName
      pDomain = CType(CType(pFeatLayer.FeatureClass, IDataset).Workspace, IWorkspaceDomains).DomainByName(fieldName)

      Index = 0

      ReturnRangeDomain = New dCollection
      ' CInt rounds to the nearest whole number, with ties going to the even one, so bounds of 2.5
      ' and 7.6 are stored as 2 and 8. A bound outside the Integer range raises, and the exception
      ' reaches the caller.
      minValue = CInt(pDomain.MinValue)
      maxValue = CInt(pDomain.MaxValue)
      ReturnRangeDomain.SetValue(minValue, "Min")
      ReturnRangeDomain.SetValue(maxValue, "Max")
   End Function

   ''' <summary>
   ''' Both keys must hold numeric text; an empty or missing entry makes CInt raise, and the error
   ''' reaches the caller.
   ''' </summary>
   Public Sub AddtoCheck(ByRef dCollDomain As dCollection, ByRef chkBox As Object)

      Dim minValue As Integer, maxValue As Integer
      minValue = CInt(dCollDomain.GetValueString("Min", ""))
      maxValue = CInt(dCollDomain.GetValueString("Max", ""))
      chkBox.ToolTipText = "( " & minValue & " - " & maxValue & " )"

   End Sub

   ' 10/31/2013 Add the DCollection
   Public Function TextCheck(ByRef dCollDomain As dCollection, ByRef txtBox As Object, Optional bSilence As Boolean = False) As Boolean
      TextCheck = True
      Dim checkAdd As Double, minValue As Double, maxValue As Double

      Try
         If Double.TryParse(txtBox.text, checkAdd) Then
            If Double.TryParse(dCollDomain.GetValueString("Min", ""), minValue) Then
               If checkAdd < minValue Then
                  TextCheck = False
                  If Not bSilence Then MsgBox("The value is less than the minimum: " & minValue)
                  txtBox.Text = ""
                  Exit Function
               End If
            Else
               TextCheck = False
            End If
            If Double.TryParse(dCollDomain.GetValueString("Max", ""), maxValue) Then
               If checkAdd > maxValue Then
                  TextCheck = False
                  If Not bSilence Then MsgBox("The value is greater than the maximum " & maxValue)
                  txtBox.Text = ""
                  Exit Function
               End If
            Else
               TextCheck = False
            End If
         Else
            TextCheck = False
         End If
      Catch ex As Exception
         TextCheck = False
         If Not bSilence Then MsgBox(ex.ToString)
      End Try

   End Function

   ''' <summary>
   ''' Produces the same tooltip as AddtoCheck but converts through CLng, so bounds beyond the
   ''' Integer range fit. Both keys must still hold numbers.
   ''' </summary>
   Public Sub SetTxtToolTip(ByRef dCollDomain As dCollection, ByRef txtBox As Object)
      Dim minValue As Long, maxValue As Long
      minValue = CLng(dCollDomain.GetValueString("Min", ""))
      maxValue = CLng(dCollDomain.GetValueString("Max", ""))
      txtBox.ToolTipText = "( " & minValue & " - " & maxValue & " )"
   End Sub
#End Region

   'Status: Working
   'pilfered from esribrowesources (c:\arcgis\gallery.arcgis.com\browse_descretedomain.htm)
   Public Sub SetTextBoxToolTip(ByRef oCtl As Object, ByRef pDomain As IRangeDomain)
      Dim strMin As String
      Dim strMax As String

      strMax = pDomain.MaxValue
      strMin = pDomain.MinValue

      oCtl.ToolTipText = "Range: (" & strMin & " to " & strMax & ")"
   End Sub

   'Status: Not Working
   ' this now might be obsolete and replaced with AddToCombo
   ' I don't think it handles nulls or shows the values as tooltips
   '
   'pilfered from esribrowesources (c:\arcgis\gallery.arcgis.com\browse_descretedomain.htm)
   Public Function DomainSetCboBox(ByRef oBox As Object, ByRef pDomain As ICodedValueDomain, Optional ByRef sDefaultValue As String = "") As Integer
      Dim strName As String
      Dim iDomainCount As Integer
      Dim n As Integer

      iDomainCount = pDomain.CodeCount
      If iDomainCount <= 0 Then Exit Function
      oBox.Clear()
      For n = 0 To iDomainCount - 1
         strName = pDomain.Name(n)
         oBox.AddItem(strName)
      Next n

      If oBox.ListCount > 0 Then
         If sDefaultValue <> "" Then
            CboSetText(oBox, sDefaultValue, False, False)
         Else
            oBox.AddItem("") 'this places a null or blank value at the end of the combo box list
            oBox.ListIndex = oBox.ListCount - 1
         End If
      End If

      DomainSetCboBox = iDomainCount

   End Function


   'Status: Not Working
   ' I'll gladly give up this function if the powers can police the
   ' returntypes of functions.
   'Purpose: return the coded domain target value
   '         return empty string if name not found
   'Construction: 02/04/2013 added trim of input streing and comparison strings
   Public Function DomainGetValue(ByRef pDomain As ICodedValueDomain, sName As String) As String
      Dim i As Integer, nCodeCount As Integer
      DomainGetValue = ""
      Try
         If pDomain Is Nothing Then
            DomainGetValue = sName
         Else
            nCodeCount = pDomain.CodeCount
            sName = Trim(sName)
            If nCodeCount > 0 Then
               For i = 0 To nCodeCount - 1
                  If sName = Trim(pDomain.Name(i)) Then
                     DomainGetValue = pDomain.Value(i)
                     Exit For
                  End If
               Next
            End If

         End If

      Catch ex As Exception
         If (ApConfigBasic.ProgDebugLevel And DebugType.LogError) = DebugType.LogError Then
            write2Log("DomainGetValue,-5221 " & ex.Message, False)
         End If
         DomainGetValue = ""
      End Try
   End Function

   'Status: Working
   'works with running all vba-type graphics
   'flicks perpixel
   Public Sub ErasePoints(ByRef pMap As IMap, ByRef pPoints As IPointCollection, Optional ByRef nPixels As Short = 10)

      Dim pGeometry As IGeometry
      Dim j As Integer, iTot As Integer
      Dim pActiveView As IActiveView = pMap

      Dim sBuffer As Double
      ' Computed before the Try, so an error in GetSizeOfOnePixel goes to the caller.
      sBuffer = nPixels * GetSizeOfOnePixel(pMap)

      Try
         If Not pPoints Is Nothing Then
            iTot = pPoints.PointCount
            If iTot > 0 Then
               For j = 0 To iTot - 1
                  pGeometry = CType(pPoints.Point(j), ITopologicalOperator).Buffer(sBuffer)
                  pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, pGeometry.Envelope)
               Next
            End If
            pPoints = Nothing
         End If
      Catch ex As Exception
         write2Log("ErasePoints,-5282 " & ex.ToString, False)
      Finally
         pActiveView = Nothing
         pPoints = Nothing
      End Try
   End Sub

   'Status: Not Working
   'works with running vba-type graphics erase the specified grpahics
   'Revisions: 02/04/2013 Add model for setup it?
   Public Sub ErasePoint(ByRef pMap As IMap, ByRef pPoint As IPoint, Optional ByRef nPixels As Short = 10)
      Dim pGeometry As IGeometry
      Dim pActiveView As IActiveView = pMap

      Dim sBuffer As Double
      sBuffer = nPixels * GetSizeOfOnePixel(pMap)
      If Not pPoint Is Nothing Then
         pGeometry = CType(pPoint, ITopologicalOperator).Buffer(sBuffer)
         pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, pGeometry.Envelope)
         pPoint = Nothing
      End If
      pActiveView = Nothing
   End Sub

   'Status: Not Working
   'works with running all vba-type graphics
   'flicks perpixel
   Public Sub ErasePolygon(ByRef pMap As IMap, ByRef pPolygon As IPolygon, Optional ByRef nPixels As Short = 10)
      Dim pGeometry As IGeometry
      Dim pActiveView As IActiveView = pMap
      Dim sBuffer As Double
      sBuffer = nPixels * GetSizeOfOnePixel(pMap)

      If Not pPolygon Is Nothing Then
         pGeometry = CType(pPolygon, ITopologicalOperator).Buffer(sBuffer)
         pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, pGeometry.Envelope)
         pPolygon = Nothing
      End If
      pActiveView = Nothing
   End Sub


   'Status: Not Working
   'works with running all vba-type graphics
   'flicks perpixel
   '          nPixels:number of pixels to use specify if current segment length is greater than grpahic tolerance
   Public Sub ErasePolyline(ByRef pMap As IMap, ByRef pPolyLine As IPolyline, Optional ByRef nPixels As Short = 10)

      Dim pGeometry As IGeometry
      Dim pActiveView As IActiveView = pMap
      Dim sBuffer As Double
      sBuffer = nPixels * GetSizeOfOnePixel(pMap)
      If Not pPolyLine Is Nothing Then
         pGeometry = CType(pPolyLine, ITopologicalOperator).Buffer(sBuffer)
         pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, pGeometry.Envelope)
         pPolyLine = Nothing
      End If
      pActiveView = Nothing
   End Sub
   'Status: Working
   'Purpose: parsesonevdate will set this up for you
   'Revision: 03/02/2015 need some extrating month day and year
   Public Function ChkDate(ByRef strDate As String, Optional ByRef iYear As Short = 0, Optional ByRef iMonth As Short = 0, Optional ByRef iDay As Short = 0, Optional ByRef strSep As String = "") As Boolean
      Dim h As Short

      Dim nDateSep As Short
      Dim strTokens() As String = Nothing
      ChkDate = True
      ' get string YYYYMMDD or YYYY/MM/DD
      If strSep = "" Then strSep = "/"
      nDateSep = StringParser(strDate, strSep, strTokens)
      ' The count returned by StringParser must be exactly three.
      If nDateSep <> 3 Then ChkDate = False
      If ChkDate Then  'must be all numeric no more than 3 digits for the year the month and date
         For h = 0 To 2
            Dim nValue As String
            nValue = strTokens(h)
            If Not IsNumeric(nValue) Then
               ChkDate = False
               Exit For
            ElseIf CDbl(nValue) > 10000 Then
               ChkDate = False
               Exit For
            ElseIf InStr(nValue, ".") > 0 Then
               ChkDate = False
               Exit For
            End If
         Next
         If ChkDate Then
            ' The first part is read as the month, the second as the day and the third as the
            ' year.
            iMonth = CShort(strTokens(0))
            iDay = CShort(strTokens(1))
            iYear = CShort(strTokens(2)) ' windows will except a two digit year
            If Not (iMonth > 0 And iMonth < 13) Then ChkDate = False
            If ChkDate Then
               ' A two-digit year is taken as 19xx. Only years 1901 to 2099 are accepted, both
               ' ends exclusive of 1900 and 2100.
               If iYear < 100 Then iYear += 1900
               If Not (iYear > 1900 And iYear < 2100) Then ChkDate = False
            End If
            If ChkDate Then
               Select Case iMonth
                  Case 1, 3, 5, 7, 8, 10, 12
                     ChkDate = (iDay > 0 And iDay < 32)
                  Case 2
                     ' The leap rule is divisibility by four alone; within the accepted years 1901
                     ' to 2099 that matches the calendar, since 2000 is a leap year.
                     If ((iYear Mod 4) = 0) Then
                        ChkDate = (iDay > 0 And iDay < 30)
                     Else
                        ChkDate = (iDay > 0 And iDay < 29)
                     End If
                  Case 4, 6, 9, 11
                     ChkDate = (iDay > 0 And iDay < 31)
               End Select
            End If
         End If
      End If
   End Function

   'Status: Working. May want to add routine to ask user to select to stop edit session.
   'Purpose: assures edits are saved if edit session is real neat but is an esri uichrome
   '         popup error message if you try to kill everything all your data in the edit
   '         session will be lost
   '05/15/2015 Use yes or no, use return statement flag
   Public Function ChkEditState(ByRef pApp As Object) As Boolean
      Dim pEditor As IEditor
      Dim pUIDEditor As UID
      Dim iResponse As Short

      pUIDEditor = New UID

      On Error GoTo GetOut

      pUIDEditor.Value = "esriEditor.Editor"

      pEditor = pApp.FindExtensionByCLSID(pUIDEditor)
      If pEditor Is Nothing Then
         ChkEditState = True
      ElseIf pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then

         iResponse = MsgBox("Save the Edits?" _
                     & Chr(10) & Chr(10) & "Yes - Save the edits" _
                     & Chr(10) & "No - Cancel all the edits" _
                     & Chr(10) & "Cancel - Exit and do nothing" _
                     & Chr(10), MsgBoxStyle.YesNoCancel)
         If iResponse = vbYes Then
            pEditor.StopEditing(True)
            ChkEditState = True
         ElseIf iResponse = vbNo Then
            pEditor.StopEditing(False)
            ChkEditState = True
         Else
            ChkEditState = False
         End If
      Else
         ChkEditState = True
      End If

      Exit Function

GetOut:
      Return False

   End Function

End Class
End Namespace
