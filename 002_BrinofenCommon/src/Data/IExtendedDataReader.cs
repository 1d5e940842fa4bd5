namespace Brinofen.Common.Data
{
	using System.Data;
	using System.Data.SqlTypes;

	/// <summary>
	/// Designed to extend the SqlDataReader, this derived interface adds enhanced access methods to a column,
	/// so that a default value may be provided.
	/// </summary>
	public interface IExtendedDataReader : IDataReader
	{
		/// <summary>
		/// Returns defaultValue instead of failing when the column value is not available.
		/// </summary>
		T TryGetValue<T>(string columnName, T defaultValue);
	    /// <summary>
	    /// Same rule as TryGetValue, but for XML columns.
	    /// </summary>
	    SqlXml TryGetXmlValue(string columnName, SqlXml defaultValue);
	}
}
