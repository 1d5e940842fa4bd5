/*
 * Wraps any IDataReader and forwards each of its members unchanged. It adds two reads by column
 * name that return the caller's default instead of throwing when the column is absent or null.
 * TryGetValue also converts the stored value to the requested type, including enums and nullable
 * types.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;

namespace Brinofen.Common.Data
{
    /// <summary>
    /// Wraps a data reader and adds reads by column name that fall back to a default value.
    /// </summary>
    public class MxDataReader : IExtendedDataReader
    {
        /// <summary>
        /// Close and Dispose act on this reader, so disposing the wrapper ends the wrapped reader.
        /// </summary>
        private readonly IDataReader _reader;

        public MxDataReader(IDataReader reader)
        {
            _reader = reader;
        }

        public T TryGetValue<T>(string columnName, T defaultValue)
        {
            int ordinal;
            try
            {
                // Only IndexOutOfRangeException, which SqlDataReader throws for an unknown name,
                // becomes defaultValue; any other exception from GetOrdinal propagates.
                ordinal = _reader.GetOrdinal(columnName);
            }
            catch (IndexOutOfRangeException)
            {
                return defaultValue;
            }
            var value = _reader.GetValue(ordinal);
            // Readers return DBNull.Value for SQL NULL, so both it and null give defaultValue.
            if (value == null || value == DBNull.Value)
                return defaultValue;
            // The value is returned as is when its boxed type already fits: an int column read as
            // int, or as int?, since a boxed int also counts as int?.
            if (value is T)
                return (T)value;
            // For a nullable T the conversion targets the underlying type: a decimal 3 read as
            // int? becomes int 3 and is boxed back as int?.
            var target = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
            // Enums take the raw number, so a tinyint 2 becomes the member with value 2 whether or
            // not one is defined; other types go through Convert.ChangeType, which throws on an
            // impossible conversion such as non-numeric text to int.
            return (T)(target.IsEnum ? Enum.ToObject(target, value) : Convert.ChangeType(value, target));
        }

        public SqlXml TryGetXmlValue(string columnName, SqlXml defaultValue)
        {
            // Only a SqlDataReader can produce SqlXml; with any other reader the result is
            // defaultValue even when the column exists.
            var sqlReader = _reader as SqlDataReader;
            int ordinal;
            try
            {
                ordinal = _reader.GetOrdinal(columnName);
            }
            catch (IndexOutOfRangeException)
            {
                return defaultValue;
            }
            if (sqlReader == null || sqlReader.IsDBNull(ordinal))
                return defaultValue;
            return sqlReader.GetSqlXml(ordinal);
        }

        /// <summary>
        /// The remaining members pass straight through, so reads by ordinal keep the wrapped
        /// reader's own null and type rules.
        /// </summary>
        public void Close() { _reader.Close(); }
        public DataTable GetSchemaTable() { return _reader.GetSchemaTable(); }
        public bool NextResult() { return _reader.NextResult(); }
        public bool Read() { return _reader.Read(); }
        public int Depth { get { return _reader.Depth; } }
        public bool IsClosed { get { return _reader.IsClosed; } }
        public int RecordsAffected { get { return _reader.RecordsAffected; } }
        public void Dispose() { _reader.Dispose(); }
        public string GetName(int i) { return _reader.GetName(i); }
        public string GetDataTypeName(int i) { return _reader.GetDataTypeName(i); }
        public Type GetFieldType(int i) { return _reader.GetFieldType(i); }
        public object GetValue(int i) { return _reader.GetValue(i); }
        public int GetValues(object[] values) { return _reader.GetValues(values); }
        public int GetOrdinal(string name) { return _reader.GetOrdinal(name); }
        public bool GetBoolean(int i) { return _reader.GetBoolean(i); }
        public byte GetByte(int i) { return _reader.GetByte(i); }
        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length) { return _reader.GetBytes(i, fieldOffset, buffer, bufferoffset, length); }
        public char GetChar(int i) { return _reader.GetChar(i); }
        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length) { return _reader.GetChars(i, fieldoffset, buffer, bufferoffset, length); }
        public Guid GetGuid(int i) { return _reader.GetGuid(i); }
        public short GetInt16(int i) { return _reader.GetInt16(i); }
        public int GetInt32(int i) { return _reader.GetInt32(i); }
        public long GetInt64(int i) { return _reader.GetInt64(i); }
        public float GetFloat(int i) { return _reader.GetFloat(i); }
        public double GetDouble(int i) { return _reader.GetDouble(i); }
        public string GetString(int i) { return _reader.GetString(i); }
        public decimal GetDecimal(int i) { return _reader.GetDecimal(i); }
        public DateTime GetDateTime(int i) { return _reader.GetDateTime(i); }
        public IDataReader GetData(int i) { return _reader.GetData(i); }
        public bool IsDBNull(int i) { return _reader.IsDBNull(i); }
        public int FieldCount { get { return _reader.FieldCount; } }
        public object this[int i] { get { return _reader[i]; } }
        public object this[string name] { get { return _reader[name]; } }
    }
}
