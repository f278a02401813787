Namespace ClsWebInventory
    Public Class DropDownListDate_Data
        Public Text As String
        Public Value As String
    End Class
End Namespace

Namespace ClsWebInventory.Shops
    ' The items of the date selectors. Texts and values are the plain numbers in every language.
    Public Class DropDownListDate
        ' The current year and the (count - 1) years before it.
        Public Shared Function Year(ByVal langID As Integer, ByVal count As Integer) As List(Of DropDownListDate_Data)
            Return Numbers(Now.Year - count + 1, Now.Year)
        End Function

        Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
            Return Numbers(1, 12)
        End Function

        Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
            Return Numbers(1, 31)
        End Function

        Private Shared Function Numbers(ByVal first As Integer, ByVal last As Integer) As List(Of DropDownListDate_Data)
            Dim result As New List(Of DropDownListDate_Data)
            For i As Integer = first To last
                result.Add(New DropDownListDate_Data With {.Text = i, .Value = i})
            Next
            Return result
        End Function
    End Class
End Namespace
