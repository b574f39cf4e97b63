/*
 * Attribute that stores one mapping target property name plus optional identity, regex
 * replacement, decimal scale and maximum length values, exposed through read-only properties.
 */
using System;

namespace ZalsaLio.EntityFramework.Mapping {
    /// <summary>
    /// All values are fixed by the constructor; the virtual getters are the only way subclasses can
    /// change what is reported.
    /// </summary>
    public class MapToAttribute : Attribute {

        string property;
        bool isIdentity = false;
        string regexPattern;
        string regexReplaceWith;
        /// <summary>
        /// Both numeric options default to -1 when not passed, and the regex strings default to
        /// empty.
        /// </summary>
        int decimalScale = -1;
        int maxLength = -1;

        public MapToAttribute(string property, bool isIdentity = false, string regexPattern = "", string regexReplaceWith = "", int decimalScale = -1, int maxLength = -1) {
            this.property = property;
            this.isIdentity = isIdentity;
            this.regexPattern = regexPattern;
            this.regexReplaceWith = regexReplaceWith;
            this.decimalScale = decimalScale;
            this.maxLength = maxLength;
        }
        public virtual string Property {
            get {
                return property;
            }
        }

        public virtual bool IsIdentity {
            get {
                return isIdentity;
            }
        }

        public virtual string RegexPattern {
            get {
                return regexPattern;
            }
        }

        public virtual string RegexReplaceWith {
            get {
                return regexReplaceWith;
            }
        }

        public virtual int DecimalScale {
            get {
                return decimalScale;
            }
        }

        public virtual int MaxLength {
            get {
                return maxLength;
            }
        }
    }
}
