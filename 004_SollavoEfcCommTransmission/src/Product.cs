using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Sollavo.Efc.TransmissionUtils;

namespace Sollavo.Efc.Comm.Transmission
{
  /// <summary>
  /// Represents an EFC Product Type.
  /// </summary>
  [System.Runtime.InteropServices.Guid("9fc98c5a-1ebb-4910-ab00-5a306d358396")]
  [System.Runtime.InteropServices.ComVisible(true)]
  [System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)]
  public class Product
	{
		/// <summary>
		/// A TaxWise Product.
		/// </summary>
		public static readonly Product TWD = new Product(1, "TWD", "TaxWise", "18");
    /// <summary>
    /// An ATX Product.
    /// </summary>
    public static readonly Product ATX = new Product(2, "ATX", "ATX", "20");
    /// <summary>
    /// A TaxWise Online Product.
    /// </summary>
    public static readonly Product TWO = new Product(3, "TWO", "TaxWise Online", "18");
    /// <summary>
    /// An InterviewPlus Product.
    /// </summary>
    public static readonly Product IPO = new Product(4, "IPO", "InterviewPlus", "18");

		private static IDictionary<int, Product> _lookupById;
		private static IDictionary<string, Product> _lookupByName;
		private static IDictionary<string, Product> _lookupByEfcType;
		/// <summary>
		/// The ID assigned to this Product.
		/// </summary>
		protected int _id;
		/// <summary>
		/// The name of this Product.
		/// </summary>
		protected string _name;
		/// <summary>
		/// The description of this Product.
		/// </summary>
		protected string _description;
		/// <summary>
		/// The EFC Type character specific to this Product.
		/// </summary>
		protected string _efcType;
		/// <summary>
		/// Represents an unknown or invalid product.
		/// </summary>
		public static readonly Product Unknown = new Product(0, "Unknown", "Invalid or Unknown Type", "TWD");
		/// <summary>
		/// Represents a null product.
		/// </summary>
		public static readonly Product Null = Unknown;

		/// <summary>
		/// Protected constructor for the enumeration.
		/// </summary>
		/// <param name="id">The ID assigned to this Product.</param>
		/// <param name="name">The name of this Product.</param>
		/// <param name="description">A short description of this Product.</param>
    /// <param name="efcType">The efcType that this Product is associated to.</param>
    protected Product(int id, string name, string description, string efcType)
		{
			_id = id;
			_name = name;
			_description = description;
			_efcType = efcType;
		}

		/// <summary>
		/// Static constructor to initialize the lookup tables.
		/// </summary>
		static Product()
		{
			_lookupById = StaticFieldLookupGenerator.CreateLookup(new Converter<Product, int>(delegate(Product p) { return p.Id; }));
			_lookupByName = StaticFieldLookupGenerator.CreateLookup(new Converter<Product, string>(delegate(Product p) { return p.Name; }), StringComparer.Ordinal);
			_lookupByEfcType = StaticFieldLookupGenerator.CreateLookup(new Converter<Product, string>(delegate(Product p) { return p.EfcType; }));
		}

        /// <summary>
        /// Public ID value accessor
        /// </summary>
        public int Id
        {
            get { return _id; }
        }

        /// <summary>
        /// Public Name accessor.
        /// </summary>
        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// Public Description accessor.
        /// </summary>
        public string Description
        {
            get { return _description; }
        }

        /// <summary>
        /// The EFC type accessor.
        /// </summary>
        public string EfcType
        {
            get { return _efcType; }
        }

        /// <summary>
        /// Returns an immutable dictionary of type Product using ID as the key.
        /// </summary>
        public static IDictionary<int, Product> LookupById
        {
            get { return _lookupById; }
        }

        /// <summary>
        /// Returns the enumerated Product based on the Integer value.
        /// </summary>
        /// <param name="idValue">The integer value for which we are searching.</param>
        /// <returns>The associated enumerated value if an integer match is found; otherwise, returns Unknown.</returns>
        public static Product ParseId(int idValue)
        {
            Product type;
            if (_lookupById.TryGetValue(idValue, out type))
            {
                return type;
            }
            return Null;
        }

        /// <summary>
        /// Returns the enumerated Product based on the product name value.
        /// </summary>
        /// <param name="name">The string name value for which we are searching.</param>
        /// <returns>The associated enumerated value if a a match is found; otherwise, returns Unknown.</returns>
        public static Product ParseName(string name)
        {
            Product type;
            if (_lookupByName.TryGetValue(name, out type))
            {
                return type;
            }
            return Null;
        }

        /// <summary>
        /// Returns the enumerated Product based on the EFC type value.
        /// </summary>
        /// <param name="type">The string type value for which we are searching.</param>
        /// <returns>The associated enumerated value if a a match is found; otherwise, returns Unknown.</returns>
        public static Product ParseEfcName(string type)
        {
            Product product;
            if (_lookupByEfcType.TryGetValue(type, out product))
            {
                return product;
            }
            return Null;
        }

        /// <summary>
        /// Implicit Product to int conversion.
        /// </summary>
        /// <param name="type">The Product to be used in the conversion.</param>
        /// <returns>The integer value of this Product.</returns>
        public static implicit operator int(Product type)
        {
            return type.Id;
        }

        /// <summary>
        /// Implicit int to Product conversion.
        /// </summary>
        /// <param name="id">The integer ID of a Product Type.</param>
        /// <returns>The associated conversion if a match was found; otherwise, returns Unknown.</returns>
        public static implicit operator Product(int id)
        {
            return ParseId(id);
        }

        /// <summary>
        /// Redefines the equality operator for this object.
        /// </summary>
        /// <param name="x">The left-side operand.</param>
        /// <param name="y">The right-side operand.</param>
        /// <returns>true or false depending on result.</returns>
        public static bool operator ==(Product x, Product y)
        {
            object left = x;
            object right = y;
            if (left == null && right == null)
            {
                return true;
            }
            else if (left == null && right != null)
            {
                return false;
            }
            else if (left != null && right == null)
            {
                return false;
            }
            else
                return x.Name == y.Name;
        }

        /// <summary>
        /// Redefines the inequality operator for this object.
        /// </summary>
        /// <param name="x">The left-side operand.</param>
        /// <param name="y">The right-side operand.</param>
        /// <returns>true or false depending on result.</returns>
        public static bool operator !=(Product x, Product y)
        {
            return !(x == y);
        }

        /// <summary>
        /// Overrides the Equals method.
        /// </summary>
        /// <param name="obj">The object to compare to this object.</param>
        /// <returns>True if the object passed in is indeed a Product and represents the same thing as this object.</returns>
        public override bool Equals(object obj)
        {
            return obj is Product && this == (Product)obj;
        }


        /// <summary>
        /// Overrides the HashCode method.
        /// </summary>
        /// <returns>An int representing the hashcode.</returns>
        public override int GetHashCode()
        {
            return _name.GetHashCode();
        }

        /// <summary>
        /// Converts this object to a reasonable string representation
        /// </summary>
        /// <returns>The name of this product</returns>
        public override string ToString()
        {
            return this.Name;
        }
    }
}
