Imports Xunit

Public Class CommentsTests
    <Fact>
    Public Sub ParsesFunctionAndClassNames()
        ' GetFunctionName keeps the qualified name before the parenthesis, and a line with none
        ' gives an empty string.
        Assert.Equal("Foo::Bar", JalbeNix.Comments.GetFunctionName("void Foo::Bar(int a)"))
        Assert.Equal("", JalbeNix.Comments.GetFunctionName("int x = 1;"))
        Assert.Equal("Foo", JalbeNix.Comments.GetClassName("class Foo : public Bar"))
    End Sub
End Class
