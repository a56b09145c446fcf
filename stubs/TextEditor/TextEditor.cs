// Stand-in for ICSharpCode.TextEditor (not served here): the syntax-mode list that 017's
// SyntaxModeProvider supplies from embedded resources (ISyntaxModeFileProvider, SyntaxMode with
// GetSyntaxModes reading the <SyntaxModes><Mode file name extensions/></SyntaxModes> list), and the
// namespaces 019 imports (ICSharpCode.TextEditor, .Gui.CompletionWindow) without using a member.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace ICSharpCode.TextEditor.Document
{
    /// <summary>One syntax mode: the mode file it is read from, its name and the file extensions it colours.</summary>
    public class SyntaxMode
    {
        public string FileName { get; set; }
        public string Name { get; set; }
        public string[] Extensions { get; set; }

        public SyntaxMode(string fileName, string name, string extensions)
        {
            FileName = fileName;
            Name = name;
            Extensions = (extensions ?? "").ToUpperInvariant().Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
        }

        public SyntaxMode(string fileName, string name, string[] extensions)
        {
            FileName = fileName;
            Name = name;
            Extensions = extensions;
        }

        /// <summary>Reads the mode list: every Mode element with its file, name and extensions attributes.</summary>
        public static List<SyntaxMode> GetSyntaxModes(Stream xmlSyntaxModeStream)
        {
            var modes = new List<SyntaxMode>();
            using (var reader = new XmlTextReader(xmlSyntaxModeStream))
            {
                while (reader.Read())
                {
                    if (reader.NodeType == XmlNodeType.Element && reader.Name == "Mode")
                    {
                        modes.Add(new SyntaxMode(reader.GetAttribute("file"), reader.GetAttribute("name"), reader.GetAttribute("extensions")));
                    }
                }
            }
            return modes;
        }

        public override string ToString()
        {
            return $"[SyntaxMode: FileName={FileName}, Name={Name}, Extensions=({string.Join(",", Extensions ?? new string[0])})]";
        }
    }

    /// <summary>Supplies syntax modes and their definition files to the editor.</summary>
    public interface ISyntaxModeFileProvider
    {
        ICollection<SyntaxMode> SyntaxModes { get; }
        XmlTextReader GetSyntaxModeFile(SyntaxMode syntaxMode);
        void UpdateSyntaxModeList();
    }
}

namespace ICSharpCode.TextEditor
{
    /// <summary>Placeholder so that the namespace exists for 019's imports.</summary>
    internal static class NamespaceDoc { }
}

namespace ICSharpCode.TextEditor.Gui.CompletionWindow
{
    /// <summary>Placeholder so that the namespace exists for 019's imports.</summary>
    internal static class NamespaceDoc { }
}
