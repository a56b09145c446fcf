using System.Collections;
using System.Collections.Generic;

namespace DALLEDEX.Plugin.Chart.DataProvider
{
  /// <summary>
  /// Indicator Data Definition
  /// </summary>
  // NOTE: Data Definitions should be defined statically at the class level of the objects who will be the source of data
  //       for clients of the DataProvider interface.
  public class DataDefinition : IEnumerable<DataField>
  {
    /// <summary>
    /// Mutable, unlike DataType, which is fixed at construction.
    /// </summary>
    public string Name { get; set; }

    /// <summary>
    /// Type of the DataPoint object being defined
    /// </summary>
    public readonly System.Type DataType;

    /// <summary>
    /// Primary data field for this data definition.  A data definition must have a primary field that will be the primary data 
    /// exported by the provider.
    /// </summary>
    public DataField PrimaryField { get; set; } = null;

    /// <summary>
    /// Ordered collection of DataFields for this data definition
    /// </summary>
    private List<DataField> mFields = new List<DataField>();

    /// <summary>
    /// For fast access of fields by name; also to track for duplicates during addition to the def
    /// </summary>
    private Dictionary<string, DataField> mFieldsByName = new Dictionary<string, DataField>();

    /// <summary>
    /// It starts with no fields, and PrimaryField stays null until a primary field is added.
    /// </summary>
    public DataDefinition(string name, System.Type datatype)
    {
      Name = name;
      DataType = datatype;
    }

    /// <summary>
    /// Known count of data fields for this data definition.
    /// </summary>
    public int FieldCount => mFields.Count;

    /// <summary>
    /// Data Field Indexer
    /// </summary>
    public DataField this[int fieldindex] => mFields[fieldindex];

    /// <summary>
    /// A by-name lookup that returns null rather than throwing for unknown names; a null name still
    /// throws from the dictionary.
    /// </summary>
    public DataField this[string fieldname]
    {
      get 
      {
        // return null if no field exists by the specified name
        if (mFieldsByName.ContainsKey(fieldname))
          return mFieldsByName[fieldname];
        else
          return null;
      }
    }

    /// <summary>
    /// Add a data field to this definition
    /// </summary>
    /// <param name="field"></param>
    public void AddDataField(DataField field)
    {
      // A null field is ignored without a trace.
      if (field != null)
      {
        // Names must be unique. A duplicate is traced with a stack trace and dropped, leaving the
        // first field in place.
        if (mFieldsByName.ContainsKey(field.Name))
        {
          Tracing.ErrorTrace("DataDefinition.AddDataField(), {0}: A data field with name '{1}' has already been added to this definition. From: {2}",
                             Name, field.Name, new System.Diagnostics.StackTrace());
        }
        else
        {
          // The list keeps insertion order for the index and for enumeration, and the dictionary
          // mirrors it for name lookup.
          mFields.Add(field);
          mFieldsByName[field.Name] = field;
          if (field.IsPrimary)
          {
            PrimaryField = field;
          }
        }
      }
    }

    /// <summary>
    /// Gets the data field value (object) for the specified provider-generated data (typically a data point)
    /// </summary>
    /// <param name="providervalue">Provider data object</param>
    /// <param name="field">Data field in this definition</param>
    /// <returns></returns>
    public object GetFieldValue(object providervalue, DataField field)
    {
      // A null input gives null; the field is not checked to belong to this definition.
      if (null == providervalue || null == field)
        return null;
      //
      return field.GetFieldValue(providervalue);
    }

    /// <summary>
    /// An unknown name returns null. A null fieldname throws from ContainsKey.
    /// </summary>
    public object GetFieldValue(object providervalue, string fieldname)
    {
      // if the provider value is null or the field doesn't exist for this data definition, the return value becomes null
      if (null == providervalue || !mFieldsByName.ContainsKey(fieldname))
        return null;
      //
      var field = mFieldsByName[fieldname];
      return field.GetFieldValue(providervalue);
    }

    #region IEnumerable
    /// <summary>
    /// Support the IEnumerable interface to allow this definition to be enumerated using foreach().
    /// </summary>
    /// <returns></returns>
    public IEnumerator<DataField> GetEnumerator()
    {
      return mFields.GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
      return mFields.GetEnumerator();
    }
    #endregion
  }
}
