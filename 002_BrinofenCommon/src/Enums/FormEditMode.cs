namespace Brinofen.Common.Enums
{
	/// <summary>
	/// Defines a form edit mode.
	/// </summary>
	public enum FormEditMode
	{
		/// <summary>
		/// None means the form is neither editing nor adding.
		/// </summary>
		None,
		Edit,
		Add
	}
}
