Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the running site as a browser does: opens a page, then posts its form back with the
' values typed in and the name of the button pressed.
Public Class Browser
    ''' <summary>
    ''' Each Browser owns one HttpClient with its own cookie container, so the session cookie set at
    ''' login goes with every later request from the same Browser. Its base address comes from the
    ''' SITE environment variable when that is set, otherwise from the local default, and every path
    ''' given to Open and Press is resolved against it.
    ''' </summary>
    ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {
        .BaseAddress = New Uri(If(Environment.GetEnvironmentVariable("SITE"), "http://127.0.0.1:8080/"))}
    ''' <summary>
    ''' This holds the HTML of the last response. Press builds its form from this field and then
    ''' replaces it, so each call acts on whatever page the previous call left.
    ''' </summary>
    Public Page As String

    Public Function Open(path As String) As String
        ' The call blocks on Result. GetStringAsync throws on a non-success status, so a failed
        ' page load fails the test here.
        Page = client.GetStringAsync(path).Result
        Return Page
    End Function

    ''' <summary>
    ''' Fields are gathered in a fixed order and later entries overwrite earlier ones: inputs on the
    ''' page, then lists, then the caller's name/value pairs, then the button. An odd count of
    ''' values throws at values(i + 1). For example, Press("btnSave", Qty(0), "4") posts every field
    ''' on the page, with GridView2$ctl02$Qty set to "4" and btnSave set to btnSave.
    ''' </summary>
    Public Function Press(button As String, ParamArray values() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Page, "<input [^>]*>")
            Dim name = Attribute(input.Value, "name")
            ' Submit inputs are left out so that only the pressed button is posted. Inputs with no
            ' name are dropped. When names repeat, the last one wins.
            If name <> "" AndAlso Attribute(input.Value, "type") <> "submit" Then form(name) = Attribute(input.Value, "value")
        Next
        For Each list As Match In Regex.Matches(Page, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim chosen = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            ' With no selected option, the first option is posted, as a browser would. A list with
            ' no options posts nothing.
            If Not chosen.Success Then chosen = Regex.Match(list.Groups(2).Value, "<option value=""([^""]*)""")
            If chosen.Success Then form(list.Groups(1).Value) = WebUtility.HtmlDecode(chosen.Groups(1).Value)
        Next
        For i = 0 To values.Length - 1 Step 2
            form(values(i)) = values(i + 1)
        Next
        ' An empty button posts the form with no button at all. The tests use this to post back
        ' after changing a list.
        If button <> "" Then form(button) = button
        ' The action comes from the first form tag. TrimStart strips any leading dots and slashes,
        ' so "./Page.aspx" becomes "Page.aspx", relative to the base address.
        Dim action = WebUtility.HtmlDecode(Regex.Match(Page, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
        ' PostAsync does not throw on an error status, so the body of an error page simply becomes
        ' Page.
        Page = client.PostAsync(action.TrimStart("."c, "/"c), New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
        Return Page
    End Function

    Private Shared Function Attribute(tag As String, name As String) As String
        ' The \b keeps the name from matching the tail of a longer attribute name. A missing
        ' attribute gives "", because a failed match's group value is empty. The name is placed in
        ' the pattern unescaped.
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\b" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ' The value of an input, or the text of a span.
    Public Function Value(id As String) As String
        ' If no input has this id, the text right after a tag whose id attribute ends it is used
        ' instead. If neither is found, the result is "".
        Dim input = Regex.Match(Page, "<input [^>]*\bid=""" & id & """[^>]*>")
        If input.Success Then Return Attribute(input.Value, "value")
        Return WebUtility.HtmlDecode(Regex.Match(Page, "id=""" & id & """>([^<]*)<").Groups(1).Value)
    End Function

    ' The grid's rows, each as its cells' texts and, last, its quantity.
    Public Function Rows(Optional grid As String = "GridView2") As List(Of String)
        ' The first tr is skipped as the header. A cell yields either its input's value (the
        ' quantity box) or its plain text. Only one group matches, so joining both groups gives
        ' that one. A cell holding any other markup is not matched and drops out of the row.
        Dim table = Regex.Match(Page, "<table[^>]*id=""" & grid & """.*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(table, "<tr>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().Skip(1).Select(
            Function(row) String.Join("|", Regex.Matches(row.Value, "<td>(?:<input [^>]*value=""([^""]*)""[^>]*>|([^<]*))</td>").Cast(Of Match)().Select(
                Function(cell) WebUtility.HtmlDecode(cell.Groups(1).Value & cell.Groups(2).Value)))).ToList()
    End Function

    Public Function Options(id As String) As List(Of String)
        ' All option values are returned in page order, selected or not.
        Dim list = Regex.Match(Page, "<select name=""" & id & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(list, "value=""([^""]*)""").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    Public Shared Function Qty(row As Integer) As String
        ' Row 0 maps to "GridView2$ctl02$Qty" and row 9 to "GridView2$ctl11$Qty". The number is
        ' always padded to two digits.
        Return "GridView2$ctl" & (row + 2).ToString("00") & "$Qty"
    End Function

    Public Function LogIn(user As String, password As String) As String
        ' The login page is opened first so that Press has its form and hidden fields to post
        ' back.
        Open("mLoginNew.aspx")
        Return Press("btnlogin", "UserName", user, "pwd", password)
    End Function

    ' The rows that a query finds in the database stand-in, each as its values joined by "|".
    Public Shared Function Query(sql As String) As List(Of String)
        Dim rows As New List(Of String)
        ' Each call opens its own connection and closes it when the rows have been read.
        Using connection As New SqlConnection("Data Source=127.0.0.1,1433;Initial Catalog=OnlineSalesOrders;User ID=test;Password=test")
            connection.Open()
            Using reader = New SqlCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    ' The invariant culture keeps decimals such as 2.50 the same on any machine. A
                    ' NULL column becomes an empty field.
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader(i), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return rows
    End Function
End Class
