Imports System.IO
Imports Xunit

''' <summary>A badge layout's JSON colours through LibFunctions.JsonToIni.</summary>
Public Class BadgeColorTests
    ''' <summary>
    ''' The two rect objects give the same colours in different notations. Fill comes out as
    ''' ForeColor and backgroundColor as BackColor. Red becomes 255 and blue becomes 16711680
    ''' (&amp;HFF0000), so red sits in the low byte and blue in the high byte.
    ''' </summary>
    <Fact>
    Public Sub ColourNamesBecomeTheSameIntegersAsHexAndRgb()
        ' Both files go in a folder unique to this run. The Finally deletes the folder with its
        ' contents even when an assertion fails.
        Dim dir = Path.Combine(Path.GetTempPath(), "badgecolor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim json = Path.Combine(dir, "b.json"), ini = Path.Combine(dir, "b.ini")
            File.WriteAllText(json, "{""front"":{""orientation"":""portrait"",""realWidth"":96,""realHeight"":192,""objects"":[" &
                "{""type"":""rect"",""width"":10,""height"":10,""left"":0,""top"":0,""fill"":""red"",""backgroundColor"":""blue"",""name"":""a""}," &
                "{""type"":""rect"",""width"":10,""height"":10,""left"":0,""top"":0,""fill"":""#ff0000"",""backgroundColor"":""rgb(0,0,255)"",""name"":""b""}]}," &
                """back"":{""objects"":[]}}")
            Call New BrataLix.LibFunctions().JsonToIni(json, ini, dir & "/")
            Dim lines = File.ReadAllLines(ini)
            ' Where keeps file order, so object a's line comes before object b's, and both must
            ' carry the same value.
            Assert.Equal({"ForeColor=255", "ForeColor=255"}, lines.Where(Function(l) l.StartsWith("ForeColor=")).ToArray())
            Assert.Equal({"BackColor=16711680", "BackColor=16711680"}, lines.Where(Function(l) l.StartsWith("BackColor=")).ToArray())
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
