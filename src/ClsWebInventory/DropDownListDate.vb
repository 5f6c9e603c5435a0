Namespace ClsWebInventory

    ''' <summary>
    ''' Text is what the list shows and Value what the form posts back; the tests post plain
    ''' numbers, such as the month number for RdoDocs_DdlMonth.
    ''' </summary>
    Public Class DropDownListDate_Data
        Public Property Text As String
        Public Property Value As String
    End Class

    Namespace Shops

        ' The items of the day, month and year lists; LangID 2 is English, any other Thai.
        Public Class DropDownListDate

            Public Shared Function Day(ByVal LangID As Integer) As List(Of DropDownListDate_Data)
                Return Items(Enumerable.Range(1, 31), Function(d) d.ToString())
            End Function

            Public Shared Function Month(ByVal LangID As Integer) As List(Of DropDownListDate_Data)
                ' Entry 1 has Value "1" and, as Text, January in en-US or that culture's Thai name
                ' for it.
                Dim names As DateTimeFormatInfo = CultureInfo.GetCultureInfo(If(LangID = 2, "en-US", "th-TH")).DateTimeFormat
                Return Items(Enumerable.Range(1, 12), Function(m) names.GetMonthName(m))
            End Function

            Public Shared Function Year(ByVal LangID As Integer, ByVal count As Integer) As List(Of DropDownListDate_Data)
                ' The newest year comes first: with count 3 in year Y the items are Y, Y-1, Y-2; a
                ' count of 0 gives an empty list and a negative count makes Enumerable.Range
                ' throw.
                Return Items(Enumerable.Range(Now.Year - count + 1, count).Reverse(), Function(y) y.ToString())
            End Function

            Private Shared Function Items(ByVal values As IEnumerable(Of Integer), ByVal text As Func(Of Integer, String)) As List(Of DropDownListDate_Data)
                Return values.Select(Function(v) New DropDownListDate_Data With {.Text = text(v), .Value = v.ToString()}).ToList()
            End Function

        End Class

    End Namespace

End Namespace
