Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.PRIREFEN.ApFramework
' ApUtilsGen.AllFieldsOk, which the framework and its parts call and no file defines.
Partial Public Class ApUtilsGen

    ''' <summary>
    ''' Checks an ApLayer's table (its pTable, else its feature layer's feature class) against
    ''' cFields and sets each ApField's FieldExist and index (its position in that table). A missing
    ''' field whose MustExist is E_Yes is an error on an input layer and is added to an output layer; a missing Required field is added to
    ''' the table (CheckOrCreate, and the parts that pass their missing Required fields); other
    ''' missing fields are skipped. Returns 0 when every
    ''' field passes, else the number of fields in error, listed in sMsg.
    ''' </summary>
    Public Function AllFieldsOk(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, ByRef oApLayer As ApLayer,
                                ByRef cFields As ApFields, ByRef pWorkspace As IWorkspace,
                                Optional ByRef sMsg As String = "") As Short
        Dim nErrors As Short = 0
        Dim pTable As ITable = Nothing
        sMsg = ""
        If cFields Is Nothing OrElse cFields.Count = 0 Then Return 0
        If oApLayer IsNot Nothing Then
            pTable = oApLayer.pTable
            If pTable Is Nothing AndAlso TypeOf oApLayer.pLayer Is IFeatureLayer Then
                pTable = TryCast(CType(oApLayer.pLayer, IFeatureLayer).FeatureClass, ITable)
            End If
        End If
        If pTable Is Nothing Then
            sMsg = "No table to check the fields of " & If(oApLayer Is Nothing, "", oApLayer.Name) & "."
            Return 1
        End If
        For Each oField As ApField In cFields.Values
            If oField Is Nothing Then Continue For
            oField.index = pTable.FindField(oField.Name)
            oField.FieldExist = (oField.index >= 0)
            If oField.FieldExist Then Continue For
            If oField.MustExist = ApField.ApFieldMustExist.E_Yes AndAlso oApLayer.ForInput Then
                nErrors += 1
                sMsg = sMsg & "Field " & oField.Name & " is missing in " & oApLayer.Name & "." & vbCrLf
            ElseIf oField.Required OrElse oField.MustExist = ApField.ApFieldMustExist.E_Yes Then
                Try
                    pTable.AddField(Me.CreateIField(oField.Name, oField.FieldType, oField.AliasName, , True, oField.FieldWidth, oField.FieldWidth, oField.Decimals))
                    oField.index = pTable.FindField(oField.Name)
                    oField.FieldExist = (oField.index >= 0)
                Catch ex As Exception
                    ApConfigBasic.write2Log("AllFieldsOk: " & oField.Name & ", " & ex.Message)
                End Try
                If Not oField.FieldExist Then
                    nErrors += 1
                    sMsg = sMsg & "Field " & oField.Name & " could not be added to " & oApLayer.Name & "." & vbCrLf
                End If
            End If
        Next
        Return nErrors
    End Function

End Class
End Namespace
