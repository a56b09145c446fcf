using System.Linq;
using System.Xml;
using DALLEDEX.T4Controls.Chart.Scripting;
using Xunit;

public class ControlsTests
{
    [Fact]
    public void ScriptEditorGetsTheChartLanguageModeFromTheEmbeddedResources()
    {
        var provider = new SyntaxModeProvider();

        var mode = Assert.Single(provider.SyntaxModes);
        Assert.Equal("CSL", mode.Name);
        Assert.Equal(new[] { ".CSL" }, mode.Extensions);

        using (var reader = provider.GetSyntaxModeFile(mode))
        {
            reader.MoveToContent();
            Assert.Equal("SyntaxDefinition", reader.Name);
            Assert.Equal("CSL", reader.GetAttribute("name"));
            var doc = new XmlDocument();
            doc.Load(reader);
            var keywords = doc.SelectNodes("//KeyWords/Key").Cast<XmlElement>().Select(k => k.GetAttribute("word")).ToList();
            Assert.Contains("INPUT", keywords);
            Assert.Contains("AND", keywords);
        }
    }
}
