''' <summary>
''' The part's holder of constants, imported by ApParams under the alias Holder. No member of it is
''' called in the part or by its callers, so it holds none.
''' </summary>
Public NotInheritable Class APConstants
End Class
