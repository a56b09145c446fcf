/*
 * Describes the fields of one data point type as an ordered list plus a name lookup of DataField
 * objects. The AddDataField overloads build these fields from a ready field, a positional index,
 * or a public field or property of DataType found by reflection. Lookups go by position or by
 * name, and GetFieldValue hands a data point to the matching field to read. The primary field is
 * whichever field marked primary was added last.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Collections;
using System.Collections.Generic;
namespace DALLEDEX.T4Chart.DataProvider
{
    /// <summary>
    /// A definition of the data fields 
    /// </summary>
    public sealed class DataDefinition : IEnumerable
    {
        // Private Fields
        private List<DataField> mFields = new List<DataField>();
        /// <summary>
        /// Kept alongside mFields so that name lookups need no scan; the two are filled together.
        /// </summary>
        private Dictionary<string, DataField> mFieldsByName = new Dictionary<string, DataField>();
        private DataField mPrimaryField = null;
        
        // Public Members
        public readonly string Name;
        public readonly Type DataType;
        
        
        // Constructors
        public DataDefinition(string name, Type datatype)
        {
            Name = name;
            DataType = datatype;
        }
        
        // Public Properties
        public DataField PrimaryField
        {
            get { return mPrimaryField; }
            set { mPrimaryField = value; }
        }
        
        public int FieldCount
        {
            get { return mFields.Count; }
        }
        
        /// <summary>
        /// Fields are ordered by insertion, and an index outside 0 to FieldCount - 1 throws from
        /// the list.
        /// </summary>
        public DataField this[int fieldindex]
        {
            get { return mFields[fieldindex]; }
        }
        
        public DataField this[string fieldname]
        {
            get
            {
                // An unknown name gives null rather than an exception.
                if (mFieldsByName.ContainsKey(fieldname))
                     return mFieldsByName[fieldname];
                return null;
            }
        }
        
        // Public Methods
        public void AddDataField(DataField field)
        {
            // A null field is ignored. A second field with a name already present is logged with
            // the stack trace and dropped, so the first one stays.
            if (field != null)
            {
                if (mFieldsByName.ContainsKey(field.Name))
                {
                    Tracing.ErrorTrace("DataDefinition.AddDataField(), {0}: A data field with name '{1}' has already been added to this definition. StackTrace: {2}", Name, field.Name, new StackTrace());
                    return;
                }
                mFields.Add(field);
                mFieldsByName[field.Name] = field;
                // A later primary field replaces an earlier one as PrimaryField.
                if (field.IsPrimary)
                {
                    mPrimaryField = field;
                }
            }
        }
        
        /// <summary>
        /// Builds a position-based field, which is read by index from indexable data points.
        /// </summary>
        public void AddDataField(string name, int memberindex, Type type, bool isprimary)
        {
            DataField field = new DataField(name, memberindex, type, isprimary);
            mFields.Add(field);
            mFieldsByName[name] = field;
            if (isprimary)
            {
                mPrimaryField = field;
            }
        }
        
        public void AddDataField(string name, string membername, Type type, bool isprimary, string formatstring, bool istickprice)
        {
            // Fields added through this overload are visible.
            AddDataField(name, membername, type, isprimary, formatstring, istickprice, true);
        }
        
        public void AddDataField(string name, string membername, Type type, bool isprimary, string formatstring, bool istickprice, bool isvisible)
        {
            if (mFieldsByName.ContainsKey(name))
            {
                Tracing.ErrorTrace("DataDefinition.AddDataField(), {0}: A data field with name '{1}' has already been added to this definition. StackTrace: {2}", Name, name, new StackTrace());
                return;
            }
            DataField field = null;
            // A public field of the data type is looked up first, then a public property. When
            // neither matches the member name, the error is logged and nothing is added, so a
            // later name lookup returns null.
            FieldInfo fi = DataType.GetField(membername);
            if (fi != null)
            {
                field = new DataField(fi, name, membername, type, isprimary, formatstring, istickprice, isvisible);
            }
            else
            {
                PropertyInfo pi = DataType.GetProperty(membername);
                if (pi != null)
                {
                    field = new DataField(pi, name, membername, type, isprimary, formatstring, istickprice, isvisible);
                }
                else
                {
                    Tracing.ErrorTrace("DataDefinition.AddDataField(), {0}: Member [{1}] does not match any fields or properties in the type {2}",
                                       Name, membername, DataType.Name);
                }
            }
            if (field != null)
            {
                mFields.Add(field);
                mFieldsByName[name] = field;
                if (isprimary)
                {
                    mPrimaryField = field;
                }
            }
        }
        
        public object GetFieldValue(object providervalue, DataField field)
        {
            // Null in either argument gives null.
            if (providervalue == null || field == null)
                return null;
            return field.GetFieldValue(providervalue);
        }
        
        public object GetFieldValue(object providervalue, string fieldname)
        {
            // A null point or an unknown name gives null instead of throwing.
            if (providervalue == null || !mFieldsByName.ContainsKey(fieldname))
                return null;
            DataField field = mFieldsByName[fieldname];
            return field.GetFieldValue(providervalue);
        }
        
        public IEnumerator GetEnumerator()
        {
            // Yields DataField objects in the order they were added.
            return mFields.GetEnumerator();
        }
    }
}
