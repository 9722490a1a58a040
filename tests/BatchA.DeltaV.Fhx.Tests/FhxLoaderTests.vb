Imports System.IO
Imports System.Text
Imports BatchA.DeltaV.Fhx
Imports Xunit

Public Class FhxLoaderTests

    ''' <summary>
    ''' The sample covers a leading comment, a header spanning two lines, a comment glued to a word,
    ''' escaped quotes, a group property and quoted text spanning lines.
    ''' </summary>
    Private Const Exported As String = "/* exported */
BATCH_RECIPE NAME=""PRC_MIX"" TYPE=PROCEDURE CATEGORY=""Recipes/Procedures""
 user=""ENGINEER"" time=1797408000/* ""16-Dec-2026"" */
{
  DESCRIPTION=""Mix \""A\"" batch""
  ATTRIBUTE_INSTANCE NAME=""MIX_TEMP""
  {
    VALUE { HIGH=95 LOW=5 CV=65.5 UNITS=""degC"" }
  }
  PFC_ALGORITHM
  {
    STEP NAME=""UP_BLEND:1"" DEFINITION=""UP_BLEND""
    {
      RECTANGLE= { X=1 Y=2 }
      STEP_PARAMETER NAME=""UP_TEMP""
      {
        ORIGIN=DEFERRED
        DEFERRED_TO=""MIX_TEMP""
      }
    }
    TRANSITION NAME=""T1"" { EXPRESSION=""'A' = 1
AND 'B' = 2"" }
  }
}
"

    Private Shared Function WriteFile(text As String, encoding As Encoding) As String
        Dim filePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".fhx")
        File.WriteAllText(filePath, text, encoding)
        Return filePath
    End Function

    <Fact>
    Public Sub Load_ReadsAnExportedUtf16File()
        ' Writing CRLF in UTF-16 LE with a byte order mark checks that the encoding is picked from
        ' the mark and that CR counts as whitespace.
        Dim filePath As String = WriteFile(Exported.Replace(vbLf, vbCrLf), New UnicodeEncoding(False, True))

        Dim document = FhxLoader.Load(filePath)

        Assert.Equal(filePath, document.FilePath)
        Dim recipe = Assert.Single(document.Blocks)
        Assert.Equal("BATCH_RECIPE", recipe.Keyword)
        Assert.Equal(2, recipe.Line)
        Assert.Equal("PRC_MIX", recipe.GetValue("name"))
        Assert.Equal("PROCEDURE", recipe.GetValue("TYPE"))
        ' The value stops where the glued comment begins.
        Assert.Equal("1797408000", recipe.Attributes("time"))
        Assert.Equal("Mix ""A"" batch", recipe.Properties("DESCRIPTION"))
        Assert.Equal("65.5", recipe.Child("ATTRIBUTE_INSTANCE", "mix_temp").Children("VALUE").Single().GetValue("CV"))

        Dim pfc = recipe.Children("PFC_ALGORITHM").Single()
        Dim stepBlock = pfc.Child("STEP", "UP_BLEND:1")
        Assert.Equal(12, stepBlock.Line)
        ' The group property RECTANGLE= { } is kept as a nested block, in file order before
        ' STEP_PARAMETER.
        Assert.Equal({"RECTANGLE", "STEP_PARAMETER"}, stepBlock.Blocks.Select(Function(b) b.Keyword))
        Assert.Equal("2", stepBlock.Children("RECTANGLE").Single().GetValue("Y"))
        Assert.Equal("MIX_TEMP", stepBlock.Child("STEP_PARAMETER", "UP_TEMP").GetValue("DEFERRED_TO"))
        Assert.Equal("'A' = 1" & vbCrLf & "AND 'B' = 2", pfc.Child("TRANSITION", "T1").GetValue("EXPRESSION"))
    End Sub

    <Theory>
    <InlineData("BATCH_RECIPE NAME=""A"" {" & vbLf & "  STEP NAME=""S"" {" & vbLf, "line 2")>
    <InlineData("A { }" & vbLf & "}", "line 2")>
    <InlineData("A {" & vbLf & "  ORIGIN=" & vbLf & "}", "line 2")>
    Public Sub Load_NamesFileAndLineOfAnError(text As String, line As String)
        Dim filePath As String = WriteFile(text, New UTF8Encoding(False))

        Dim failure = Assert.Throws(Of FormatException)(Function() FhxLoader.Load(filePath))

        ' Only the file name is checked, since the message holds the path exactly as it was
        ' passed.
        Assert.Contains(Path.GetFileName(filePath), failure.Message)
        Assert.Contains(line, failure.Message)
    End Sub

End Class
