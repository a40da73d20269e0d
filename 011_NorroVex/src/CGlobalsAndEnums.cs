/*
 * Describes a dataset's layout as a source type plus an ordered list of field definitions. Each
 * definition carries an enabled flag, a length, a name, a data type and an added flag. Both
 * classes control their serialized form through ISerializable: GetObjectData writes named entries,
 * and the special constructor walks the stored entries by name. So entries may come in any order,
 * unknown names are ignored, and a missing entry leaves its field at the type default.
 * CDatasetSchema empties and drops its list when disposed, while CFieldDefinition holds only plain
 * values and has no cleanup.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;

namespace NorroVex
{
    /// <summary>
    /// Because the class implements ISerializable, formatters call GetObjectData and the
    /// (SerializationInfo, StreamingContext) constructor rather than copying fields directly.
    /// </summary>
    [Serializable]
    public class CDatasetSchema : ISerializable, IDisposable
    {
        private genmDataSourceType mvenmSourceType;

        private List<CFieldDefinition> mlstFieldDefinitions;

        private bool mblnDisposedValue;

        public genmDataSourceType SourceType
        {
            get
            {
                return this.mvenmSourceType;
            }
            set
            {
                this.mvenmSourceType = value;
            }
        }

        /// <summary>
        /// Hands out and accepts the list itself, not a copy, so a change made through either side
        /// shows on the other. Dispose also empties a list that a caller still holds.
        /// </summary>
        public List<CFieldDefinition> FieldDefinitions
        {
            get
            {
                return this.mlstFieldDefinitions;
            }
            set
            {
                this.mlstFieldDefinitions = value;
            }
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            // SourceType is recorded as int and read back with GetInt32, so the enum is stored as
            // its number.
            info.AddValue("SourceType", this.mvenmSourceType, typeof(int));
            info.AddValue("FieldDefinitions", this.mlstFieldDefinitions, typeof(List<CFieldDefinition>));
        }

        public CDatasetSchema(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            // This constructor does not run the parameterless one. An absent entry therefore
            // leaves SourceType at the enum's zero value and FieldDefinitions null, rather than
            // CSVFiles and an empty list.
            SerializationInfoEnumerator enumerator = info.GetEnumerator();
            while (enumerator.MoveNext())
            {
                string name = enumerator.Name;
                if (name == "SourceType")
                {
                    this.mvenmSourceType = (genmDataSourceType)((uint)info.GetInt32("SourceType"));
                }
                else if (name == "FieldDefinitions")
                {
                    this.mlstFieldDefinitions = (List<CFieldDefinition>)info.GetValue("FieldDefinitions", typeof(List<CFieldDefinition>));
                }
            }
        }

        public CDatasetSchema()
        {
            try
            {
                // A new schema starts with CSV files as its source and an empty, non-null field
                // list.
                this.mvenmSourceType = genmDataSourceType.CSVFiles;
                this.mlstFieldDefinitions = new List<CFieldDefinition>();
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// Marks the object disposed, then empties and drops the field list. Any later use of
        /// FieldDefinitions sees null. The list is cleared only on the Dispose path, not by the finalizer.
        /// </summary>
        protected virtual void Dispose(bool blnDisposing)
        {
            int managedThreadId = Thread.CurrentThread.ManagedThreadId;
            try
            {
                if (!this.mblnDisposedValue && blnDisposing)
                {
                }
                // The list is dropped on every call, so a second Dispose finds null and skips the
                // Clear.
                this.mblnDisposedValue = true;
                if (blnDisposing && this.mlstFieldDefinitions != null)
                {
                    this.mlstFieldDefinitions.Clear();
                }
                this.mlstFieldDefinitions = null;
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
        }

        public void Dispose()
        {
            int managedThreadId = Thread.CurrentThread.ManagedThreadId;
            try
            {
                this.Dispose(true);
                // Keeps the finalizer from calling Dispose(false) again later.
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
        }

        ~CDatasetSchema()
        {
            int managedThreadId = Thread.CurrentThread.ManagedThreadId;
            try
            {
                this.Dispose(false);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
        }
    }

    /// <summary>
    /// Serialized by name in the same way as CDatasetSchema, with one entry per property.
    /// </summary>
    [Serializable]
    public class CFieldDefinition : ISerializable
    {
        private bool blnEnabled;

        private int intLength;

        private string strName;

        private genmFTDataTypes enmType;

        private bool blnAdded;

        public bool Enabled
        {
            get
            {
                return this.blnEnabled;
            }
            set
            {
                this.blnEnabled = value;
            }
        }

        public int Length
        {
            get
            {
                return this.intLength;
            }
            set
            {
                this.intLength = value;
            }
        }

        public string Name
        {
            get
            {
                return this.strName;
            }
            set
            {
                this.strName = value;
            }
        }

        public genmFTDataTypes Type
        {
            get
            {
                return this.enmType;
            }
            set
            {
                this.enmType = value;
            }
        }

        public bool Added
        {
            get
            {
                return this.blnAdded;
            }
            set
            {
                this.blnAdded = value;
            }
        }

        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            info.AddValue("Enabled", this.blnEnabled, typeof(bool));
            info.AddValue("Length", this.intLength, typeof(int));
            info.AddValue("Name", this.strName, typeof(string));
            // Type is stored as the enum type itself, while CDatasetSchema stores SourceType as
            // int.
            info.AddValue("Type", this.enmType, typeof(genmFTDataTypes));
            info.AddValue("Added", this.blnAdded, typeof(bool));
        }

        public CFieldDefinition(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            // Missing entries keep C# defaults, which differ from the parameterless constructor:
            // Enabled is false rather than true, Name is null rather than "", and Type is the
            // enum's zero value.
            SerializationInfoEnumerator enumerator = info.GetEnumerator();
            while (enumerator.MoveNext())
            {
                string name = enumerator.Name;
                if (name != null)
                {
                    if (name == "Enabled")
                    {
                        this.blnEnabled = info.GetBoolean("Enabled");
                        // Each match moves on to the next entry. A name that matches none of the
                        // five falls through and is ignored.
                        continue;
                    }
                    if (name == "Length")
                    {
                        this.intLength = info.GetInt32("Length");
                        continue;
                    }
                    if (name == "Name")
                    {
                        this.strName = info.GetString("Name");
                        continue;
                    }
                    if (name == "Type")
                    {
                        this.enmType = (genmFTDataTypes)info.GetValue("Type", typeof(genmFTDataTypes));
                        continue;
                    }
                    if (name == "Added")
                    {
                        this.blnAdded = info.GetBoolean("Added");
                    }
                }
            }
        }

        public CFieldDefinition()
        {
            try
            {
                // A new definition starts enabled, with an empty name, zero length, the Null type
                // and not added.
                this.blnEnabled = true;
                this.intLength = 0;
                this.strName = "";
                this.enmType = genmFTDataTypes.Null;
                this.blnAdded = false;
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public CFieldDefinition(bool blnEnabled, int intLength, string strName, genmFTDataTypes venmType, bool blnAdded)
        {
            try
            {
                // The values go through the property setters, which store them unchanged. There is
                // no range check on the length, and a null name stays null.
                this.Enabled = blnEnabled;
                this.Length = intLength;
                this.Name = strName;
                this.Type = venmType;
                this.Added = blnAdded;
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }
    }
}
