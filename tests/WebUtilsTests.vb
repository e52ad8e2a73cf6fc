''' <summary>
''' StripSlashes drops only backslashes that escape a quote and keeps a\b as it is. HtmlDecode turns
''' named and numeric entities back into characters.
''' </summary>
Public Class WebUtilsTests
    <Fact>
    Public Sub StripSlashes_RemovesOnlyEscapingBackslashes()
        Assert.Equal("it's ""x"" a\b", WebUtils.StripSlashes("it\'s \""x\"" a\b"))
    End Sub

    <Fact>
    Public Sub HtmlDecode_DecodesEntities()
        Assert.Equal("Tom & Jerry's <b>", WebUtils.HtmlDecode("Tom &amp; Jerry&#39;s &lt;b&gt;"))
    End Sub
End Class
