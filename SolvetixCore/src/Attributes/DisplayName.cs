/*
 * Attribute for properties that carries a display name and a SimpleValue flag; derived classes
 * that override the property do not inherit it.
 */
using System;

namespace Solvetix.Core.Attributes
{
    [AttributeUsage(AttributeTargets.Property, Inherited = false)]
    public class DisplayName : Attribute
    {
        private string name = "";
        /// <summary>
        /// Stays true unless the two-argument constructor or the setter changes it.
        /// </summary>
        private bool simpleValue = true;

        public DisplayName(string name)
        {
            this.name = name;
        }

        public DisplayName(string name, bool simpleValue)
        {
            this.name = name;
            this.simpleValue = simpleValue;
        }

        public string Name
        {
            get { return this.name; }
        }

        public bool SimpleValue
        {
            get { return this.simpleValue; }
            set { this.simpleValue = value; }
        }
    }
}
