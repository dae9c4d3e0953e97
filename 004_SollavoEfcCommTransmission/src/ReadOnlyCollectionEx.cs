using System.Collections.Generic;

namespace Sollavo.Efc.Comm.Transmission
{
	public class ReadOnlyCollectionEx<T> : System.Collections.ObjectModel.ReadOnlyCollection<T>
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ReadOnlyCollectionEx{T}"/> class.
		/// </summary>
		/// <param name="list">The list.</param>
		 public ReadOnlyCollectionEx(IList<T> list)
	        : base(list)
	    {
	    }

		/// <summary>
		/// Gets the first item of type.
		/// </summary>
		/// <typeparam name="J"></typeparam>
		/// <returns></returns>
		public J GetFirstItemOfType<J>()
		{
			J retVal = default(J);

			foreach(T item in this.Items )
			{
				object tempObject = item;
				if( tempObject is J )
				{
					retVal = (J) tempObject;
					break;
				}

			}
			return retVal;
		}

		/// <summary>
		/// Gets all items of type.
		/// </summary>
		/// <typeparam name="J"></typeparam>
		/// <returns></returns>
		public ReadOnlyCollectionEx<J> GetAllItemsOfType<J>()
		{
			List<J> list = new List<J>();
			foreach( T item in this.Items )
			{
				object tempObject = item;
				if( tempObject is J )
				{
					list.Add( (J)tempObject );
				}

			}
			return new ReadOnlyCollectionEx<J>( list );
		}
	}
}
