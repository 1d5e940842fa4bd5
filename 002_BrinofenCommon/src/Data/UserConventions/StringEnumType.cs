/*
 * Maps an enum T to a string column, writing a member's DescriptionAttribute text when it has one
 * and its name otherwise. Reading sends the column text through GetEnumFromDescription, which
 * matches descriptions first and then names; writing uses GetEnumDescription and stores NULL for a
 * null value or for the text Unknown. Database NULLs, non-string column values, unmatched text and
 * a null DeepCopy input all fall back to parsing the name Unknown, so T needs a member called
 * Unknown or Enum.Parse throws ArgumentException. Second-level caching stores the member name
 * through Disassemble and parses it back in Assemble.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using NHibernate;
using NHibernate.SqlTypes;
using NHibernate.UserTypes;

namespace Brinofen.Common.Data.UserConventions {
    [Serializable]
    public class StringEnumType<T> : IUserType
    {
        private static readonly string Unknown = "Unknown";

        /// <summary>
        /// Returns false whenever either side is null, both included; otherwise values are equal
        /// when their member names match.
        /// </summary>
        public bool Equals(object x, object y)
        {
            if( x == null || y == null )
            {
                return false;
            }

            T valueOfX = (T)x;
            return ((T) y).ToString() == valueOfX.ToString();
        }

        public int GetHashCode(object x)
        {
          return  x.GetHashCode();
        }

        public object NullSafeGet(DbDataReader rs, string[] names, NHibernate.Engine.ISessionImplementor session, object owner)
        {
            // This type handles a single column only.
            if( names.Length != 1 )
            {
                throw new InvalidOperationException("names array has more than one element. can't handle this!");
            }

            // DBNull is not a string, so a NULL column takes the Unknown path below.
            object val = rs[names[0]];
            // A database NULL or a non-string column value gives Unknown, which is written as NULL.
            if( val is string )
            {
                return GetEnumFromDescription( (string) val );
            }

            return GetEnumFromDescription(Unknown);
            
        }


        public void NullSafeSet(DbCommand cmd, object value, int index, NHibernate.Engine.ISessionImplementor session)
        {
            DbParameter parameter = cmd.Parameters[index];
            // A member Active marked [Description("A")] is stored as "A"; a member without the
            // attribute is stored as its name.
            string stringValue = value == null ? null : GetEnumDescription((T) value);
            if (value == null || stringValue == Unknown )
            {
                parameter.Value = DBNull.Value;
            }
            else
            {
                parameter.Value = stringValue;
            }
        }

        public object DeepCopy(object value)
        {
            if( value == null )
            {
                return GetEnumFromDescription(Unknown);
            }
                                     
            // The copy is rebuilt from the member name, which GetEnumFromDescription resolves
            // through its name check.
            return GetEnumFromDescription(((T) value).ToString());           
        }

        public object Replace(object original, object target, object owner)
        {
            return original;
        }

        public object Assemble(object cached, object owner)
        {
            var cachedAsString = cached as string;
            if (cachedAsString != null)
            {
                // Expects the member name produced by Disassemble; any cached value that is not a
                // string gives null.
                return (T) Enum.Parse(typeof (T), cachedAsString);
            }
            return null;
        }

        public object Disassemble(object value)
        {
            var valueAsEnum = (T) value;
            return valueAsEnum == null ? null : valueAsEnum.ToString();
        }

        public NHibernate.SqlTypes.SqlType[] SqlTypes
        {
            get { return new SqlType[]{new StringSqlType()}; }
        }

        public Type ReturnedType
        {   
            get{return typeof(T);}
        }

        public bool IsMutable
        {
            get { return true; }
        }

        static string GetEnumDescription(T value)
        {
            // The public field whose name matches the value's ToString carries the
            // DescriptionAttribute.
            var attribs = (DescriptionAttribute[])value.GetType().GetField(value.ToString()).GetCustomAttributes(typeof(DescriptionAttribute), false);
            return attribs.Length > 0 ? attribs[0].Description : value.ToString();
        }

        static T GetEnumFromDescription(string value)
        {
            var enumType = typeof (T);
            // GetFields on an enum also returns its public instance field holding the underlying
            // number.
            var fields = enumType.GetFields();
            
            foreach (var field in fields)
            {
                // That underlying-value field has a non-enum type such as int, so this check
                // passes only the declared members.
                if (field.FieldType.IsEnum && field.FieldType.IsPublic) 
                {
                    var attributes = (DescriptionAttribute[]) field.GetCustomAttributes(typeof (DescriptionAttribute), false);
                    // A description match is checked before the name, field by field, so the first
                    // field that matches either way is returned.
                    if(attributes.Length > 0 && attributes[0].Description == value)
                    {
                        return (T)field.GetRawConstantValue();
                    }
                    
                    //Otherwise check the value
                    if(field.GetValue(enumType).ToString() == value)
                    {
                        return (T)field.GetRawConstantValue();
                    }
                }
            }

            return (T)Enum.Parse(enumType, Unknown);
        }
    }
}
