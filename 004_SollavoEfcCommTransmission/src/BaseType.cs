/*
 * Defines a COM-visible base for lookup types that each carry an integer id, a name, a description
 * and a separate name used on the wire. All four values are set once by the protected constructor
 * and exposed read-only.
 */
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("5C63312B-237E-42df-BC58-7CB5BE09B91A")
    ]
    public class BaseType
    {
        protected int _id;
        protected string _name;
        protected string _description;
        protected string _efcName;

        public int Id { get { return _id; } }
        public string Name { get { return _name; } }
        public string Description { get { return _description; } }
        public string EfcName { get { return _efcName; } }

        /// <summary>
        /// Protected, so only subclasses such as ReturnType can create instances, each as one of
        /// their own static members.
        /// </summary>
        protected BaseType(int id, string name, string description, string efcName)
        {
            _id = id;
            _name = name;
            _description = description;
            _efcName = efcName;
        }
    }

}
