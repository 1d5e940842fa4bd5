namespace Brinofen.Common.Domain
{
	/// <summary>
	/// Provides enumerated Crud events.
	/// </summary>
	public enum CrudEvent
	{
		/// <summary>
		/// Values follow the usual create, read, update, delete order.
		/// </summary>
		Create,
		Read,
		Update,
		Delete
	}
}
