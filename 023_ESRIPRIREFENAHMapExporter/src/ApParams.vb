' Looks up an ApParam in this string-keyed dictionary by one of its own property values rather
' than by key. Each lookup trims and upper-cases the search text, scans the values in key
' enumeration order, and returns the first one whose upper-cased Name, TemplateValue or
' RuntimeValue equals it, or Nothing.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports Holder = ESRI.PRIREFEN.AHMapExporter.APConstants


Public Class ApParams
    Inherits Dictionary(Of String, ApParam)
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Matching ignores the dictionary key, so a key that differs from Name is never used. Only the
    ''' search text is trimmed: " title " finds Name "Title" but not "Title ".
    ''' </summary>
    Public Function GetApParamByName(ByVal sName As String) As ApParam

        Dim oAppParam As ApParam
        Dim oReturnParam As ApParam = Nothing

        Try

            ' A Nothing sName throws here, and the catch turns that into a Nothing result.
            sName = sName.Trim.ToUpper()

            For Each sKey As String In Me.Keys
                oAppParam = Me(sKey)
                ' An entry whose Name is Nothing throws, which returns Nothing even if a later
                ' entry would match.
                If oAppParam.Name.ToUpper = sName Then
                    oReturnParam = oAppParam
                    Exit For
                End If
            Next

        Catch ex As Exception
            oReturnParam = Nothing
        End Try

        GetApParamByName = oReturnParam

    End Function

    ''' <summary>
    ''' Same scan as GetApParamByName, compared against TemplateValue.
    ''' </summary>
    Public Function GetApParamByTemplateValue(ByVal sName As String) As ApParam

        Dim oAppParam As ApParam
        Dim oReturnParam As ApParam = Nothing

        Try

            sName = sName.Trim.ToUpper()

            For Each sKey As String In Me.Keys
                oAppParam = Me(sKey)
                If oAppParam.TemplateValue.ToUpper = sName Then
                    oReturnParam = oAppParam
                    Exit For
                End If
            Next

        Catch ex As Exception
            oReturnParam = Nothing
        End Try

        GetApParamByTemplateValue = oReturnParam

    End Function

    ''' <summary>
    ''' Same scan as GetApParamByName, compared against RuntimeValue.
    ''' </summary>
    Public Function GetApParamByRuntimeValue(ByVal sName As String) As ApParam

        Dim oAppParam As ApParam
        Dim oReturnParam As ApParam = Nothing

        Try

            sName = sName.Trim.ToUpper()

            For Each sKey As String In Me.Keys
                oAppParam = Me(sKey)
                If oAppParam.RuntimeValue.ToUpper = sName Then
                    oReturnParam = oAppParam
                    Exit For
                End If
            Next

        Catch ex As Exception
            oReturnParam = Nothing
        End Try

        GetApParamByRuntimeValue = oReturnParam

    End Function
End Class
