using System;
using ExcelTopic = ExcelDna.Integration.Rtd.ExcelRtdServer.Topic;

namespace T4RTDExcelDNA;

/// <summary>
/// Base of every RTD topic: the Excel topic it feeds, the strings the cell asked with, and the
/// category and field they name.
/// </summary>
public abstract class Topic
{
    private readonly ExcelTopic moExcelTopic;
    private Array moStrings;

    protected string mstrCatagory = string.Empty;
    protected string mstrField = string.Empty;

    protected Topic(ExcelTopic excelTopic)
    {
        moExcelTopic = excelTopic;
    }

    public int TopicID => moExcelTopic.TopicId;

    public Array Strings => moStrings;

    public string Field => mstrField;

    /// <summary>Keeps the request strings; false when there are none.</summary>
    public bool SetStrings(Array strings)
    {
        if (strings == null || strings.Length == 0)
        {
            return false;
        }

        moStrings = strings;
        return true;
    }

    protected internal abstract bool Init(Array strings);

    /// <summary>Cells asking for the same thing share this id.</summary>
    public abstract string UniqueID { get; }

    /// <summary>Shows the value in every cell of this topic.</summary>
    public void RaiseNewValue(UpdateData data)
    {
        moExcelTopic.UpdateValue(data.Value);
    }

    /// <summary>Tells the cell that its field is not one this topic knows.</summary>
    public void RaiseInvalidField()
    {
        moExcelTopic.UpdateValue("Invalid Field: " + mstrField);
    }
}
