Imports System.Data
Imports System.Data.SqlClient
Imports DBToolbox.SqlClient
Imports Xunit

''' <summary>
''' Tests SqlParameterList's name handling, copying and text output. Lookups by name ignore case.
''' Add with an existing name drops the old entry and appends the new one at the end. Copy yields
''' independent parameter objects. ToString and ToStringHtml list each parameter's name, value, type
''' and size, HTML-escaping values.
''' </summary>
Public Class SqlParameterListTests

    <Fact>
    Public Sub AddReplacesByNameIgnoringCase()
        Dim List As New SqlParameterList
        List.Add("@Name", SqlDbType.VarChar, Nothing)
        ' A Nothing value is stored as DBNull.Value, and "@NAME" still finds "@Name".
        Assert.Equal(Of Object)(DBNull.Value, List.Find("@NAME").Value)
        List.Add(New SqlParameter("@Id", SqlDbType.Int) With {.Value = 1})
        List.Add("@name", SqlDbType.VarChar, "Ann")
        Assert.Equal(2, List.Count)
        ' Re-adding "@name" removed the original at index 0 and appended, so it now sits after
        ' "@Id".
        Assert.Same(List(1), List("@NAME"))
        Assert.Equal(Of Object)("Ann", List("@Name").Value)
        Assert.True(List.ContainsParamName("@ID"))
        ' Find returns Nothing for an unknown name, whereas the name indexer throws.
        Assert.Null(List.Find("@Other"))
        List.Remove("@iD")
        Assert.False(List.ContainsParamName("@Id"))
        Assert.Single(List)
    End Sub

    <Fact>
    Public Sub NameIndexerRefusesUnknownNamesAndSetting()
        Dim List As New SqlParameterList
        List.Add("@Id", SqlDbType.Int, 1)
        Assert.Throws(Of ArgumentException)(Function() List("@Other"))
        ' The name indexer only reads; assigning through it throws.
        Assert.Throws(Of InvalidOperationException)(Sub() List("@Id") = New SqlParameter("@Id", 2))
    End Sub

    <Fact>
    Public Sub CopyGivesNewParametersWithTheSameNamesAndValues()
        Dim List As New SqlParameterList
        List.Add("@Id", SqlDbType.Int, 1)
        List.Add("@Name", SqlDbType.VarChar, "Ann")
        Dim Copy As SqlParameterList = List.Copy()
        Assert.Equal(2, Copy.Count)
        Assert.NotSame(List(0), Copy(0))
        Assert.Equal(Of Object)("Ann", Copy("@Name").Value)
        Copy("@Id").Value = 2
        ' Editing the copy leaves the original's value at 1.
        Assert.Equal(Of Object)(1, List("@Id").Value)
    End Sub

    <Fact>
    Public Sub ToStringListsEachParameter()
        Dim List As New SqlParameterList
        Assert.Equal("[Parameter list is empty]", List.ToString())
        Assert.Equal("<p>[Parameter list is empty]</p>", List.ToStringHtml())
        List.Add("@Id", SqlDbType.Int, 7)
        List.Add("@Name", SqlDbType.VarChar, "Ann")
        Assert.Equal("Parameter @Id: 7 (Int, 0)" & vbCrLf & "Parameter @Name: Ann (VarChar, 3)" & vbCrLf, List.ToString())
        Assert.Equal("<ul><li>Parameter @Id: 7 (Int, 0)</li>" & vbCrLf & "<li>Parameter @Name: Ann (VarChar, 3)</li>" & vbCrLf & "</ul>" & Environment.NewLine, List.ToStringHtml())
        List("@Name").Value = "<b>Ann</b>"
        ' Size 10 is the unescaped length of "<b>Ann</b>"; escaping changes only the displayed
        ' text.
        Assert.Contains("<li>Parameter @Name: &lt;b&gt;Ann&lt;/b&gt; (VarChar, 10)</li>", List.ToStringHtml())
    End Sub

End Class
