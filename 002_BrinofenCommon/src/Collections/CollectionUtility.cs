/*
 * Joins the items of any enumerable into one string, separated by a comma unless another delimiter
 * is given.
 */
using System.Collections;
using System.Text;

namespace Brinofen.Common.Collections {
	public static class CollectionUtility {
		public static string CreateDelimitedString(IEnumerable collection) {
			return CreateDelimitedString(collection, ",");
		}

		public static string CreateDelimitedString(IEnumerable collection, string delimiter) {
			bool isFirst = true;
			StringBuilder builder = new StringBuilder();
			foreach(object item in collection) {
				// Only the first item gets no leading delimiter, so 1, 2, 3 with "," gives
				// "1,2,3"; an empty collection gives "".
				builder.AppendFormat("{0}{1}", isFirst ? "" : delimiter, item);
				isFirst = false;
			}
			return builder.ToString();
		}
	}
}
