/*
 * Defines a fixed set of processing directives as static instances, each with an id, a name, a
 * description and a web service directive type. The static constructor builds three lookups from
 * those instances. The Parse methods use these lookups to map an id, a name or a web service type
 * back to an instance, and fall back to Unknown when none matches. Implicit conversions to and
 * from int go through Id and ParseId, and equality is decided by Name.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Sollavo.Efc.TransmissionUtils;
using Efctype = Sollavo.Efc.WebServiceComms.ProcessingDirectiveType;

namespace Sollavo.Efc.Comm.Transmission
{
    [ComVisible( true )]
    [Guid("CF1C560F-22ED-4673-A265-285C97FB3CA7")]
    [ClassInterface( ClassInterfaceType.AutoDual )]
    public class ProcessingDirective
    {
        /// <summary>
        /// These lookups are filled once in the static constructor and only read afterwards.
        /// </summary>
        static IDictionary<int, ProcessingDirective> _lookupById;
        static IDictionary<string, ProcessingDirective> _lookupByName;
        static IDictionary<Efctype, ProcessingDirective> _lookupByEfcType;

        protected int _id;
        protected string _name;
        protected string _description;
        protected Efctype _efcType;

        public static readonly ProcessingDirective Unknown = new ProcessingDirective(0, "Unknown", "Invalid or Unknown Type", Efctype.PreProcessStatus);
        /// <summary>
        /// Null is the same instance as Unknown, so Null == Unknown, and a failed parse returns
        /// Unknown rather than a null reference.
        /// </summary>
        public static readonly ProcessingDirective Null = Unknown;

        public static readonly ProcessingDirective Live = new ProcessingDirective( 1, "Live", "", Efctype.Live);
        public static readonly ProcessingDirective ATSTest = new ProcessingDirective(2, "ATSTest", "", Efctype.ATSTest);
        public static readonly ProcessingDirective PATSTest = new ProcessingDirective(3, "PATSTest", "", Efctype.PATSTest);
        public static readonly ProcessingDirective BankTest = new ProcessingDirective( 4, "BankTest", "", Efctype.BankTest);
        public static readonly ProcessingDirective Training = new ProcessingDirective( 5, "Training", "", Efctype.Training);
        public static readonly ProcessingDirective QATest = new ProcessingDirective( 6, "QATest", "", Efctype.QATest);
        /// <summary>
        /// DeveloperTest shares PreProcessStatus with Unknown, so that web service type cannot tell
        /// the two apart; which one ParseEfcType returns depends on how CreateLookup treats the
        /// shared key.
        /// </summary>
        public static readonly ProcessingDirective DeveloperTest = new ProcessingDirective(7, "DeveloperTest", "", Efctype.PreProcessStatus);

        /// <summary>
        /// Static field initializers run before this body, so every directive instance exists when
        /// the lookups are built from them.
        /// </summary>
        static ProcessingDirective()
        {
            _lookupById = StaticFieldLookupGenerator.CreateLookup<int, ProcessingDirective>(
                delegate(ProcessingDirective p) { return p.Id; } );

            // Ordinal comparison makes ParseName exact and case sensitive: "Live" finds Live,
            // while "live" gives Unknown.
            _lookupByName = StaticFieldLookupGenerator.CreateLookup<string, ProcessingDirective>(
                delegate(ProcessingDirective p) { return p.Name; }, StringComparer.Ordinal );

            _lookupByEfcType = StaticFieldLookupGenerator.CreateLookup<Efctype, ProcessingDirective>(
                delegate(ProcessingDirective p) { return p.EfcType; } );
        }

        /// <summary>
        /// The constructor is protected, so only this class and its subclasses can add directives.
        /// </summary>
        protected ProcessingDirective( int id, string name, string description, Efctype efcType )
        {
            _id = id;
            _name = name;
            _description = description;
            _efcType = efcType;
        }

        public int Id
        {
            get { return _id; }
        }

        public string Name
        {
            get { return _name; }
        }

        public string Description
        {
            get { return _description; }
        }

        public Efctype EfcType
        {
            get{return _efcType;}
        }

        public static IDictionary<int, ProcessingDirective> LookupById
        {
            get { return _lookupById; }
        }

        /// <summary>
        /// Finds the directive by id.
        /// </summary>
        /// <param name="idValue">The id.</param>
        /// <returns></returns>
        public static ProcessingDirective ParseId( int idValue )
        {
            ProcessingDirective retVal;
            // An id that is not found falls back to Null; for example, ParseId(3) gives PATSTest
            // and ParseId(42) gives Unknown.
            if( _lookupById.TryGetValue( idValue, out retVal ) )
            {
                return  retVal;
            }
            else return Null;
        }

        /// <summary>
        /// Parses the name.
        /// </summary>
        /// <param name="name">The string to parse.</param>
        /// <returns></returns>
        public static ProcessingDirective ParseName( string name )
        {
            ProcessingDirective retVal;
            if (_lookupByName.TryGetValue(name, out retVal))
            {
            return  retVal;
            }
            else return Null;
        }

        /// <summary>
        /// Parses the efctype.
        /// </summary>
        /// <param name="type">The web service directive type.</param>
        /// <returns></returns>
		public static ProcessingDirective ParseEfcType( Efctype type )
        {
            ProcessingDirective retVal;
            if (_lookupByEfcType.TryGetValue(type, out retVal))
            {
            return retVal;
            }
            else return Null;
        }

        /// <summary>
        /// Performs an implicit conversion from a ProcessingDirective to an int.
        /// </summary>
        /// <param name="type">The directive.</param>
        /// <returns>The result of the conversion.</returns>
        public static implicit operator int( ProcessingDirective type )
        {
			// A null directive throws NullReferenceException here, because Id is read from it.
			return type.Id;
        }

        /// <summary>
        /// Performs an implicit conversion from an int to a ProcessingDirective .
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public static implicit operator ProcessingDirective( int id )
        {
            // Lets an int be assigned directly: ProcessingDirective d = 4 gives BankTest, and any
            // id without a directive gives Unknown.
            return ParseId(id);
        }


        public static bool operator ==(ProcessingDirective x, ProcessingDirective y)
        {
            // The casts to object compare references without calling this operator again, which
            // would otherwise recurse.
            if ((object)x == null && (object)y == null)
                return true;
            if ((object)x == null && (object)y != null)
                return false;
            if ((object)x != null && (object)y == null)
                return false;
            // Two instances are equal when their names match exactly, whatever their ids.
            return ( x.Name == y.Name );
        }

        public static bool operator !=(ProcessingDirective x, ProcessingDirective y)
        {
            return !(x == y);
        }

        public override bool Equals(object obj)
        {
            if (!(obj is ProcessingDirective))
                return false;
            var other = obj as ProcessingDirective;
            return this == other;
        }

        public override int GetHashCode()
        {
            // Hashes the name, so directives that are equal under == also hash alike.
            return this._name.GetHashCode(); 
        }

        public override string ToString()
        {
            return Name;
        }

    }

}
