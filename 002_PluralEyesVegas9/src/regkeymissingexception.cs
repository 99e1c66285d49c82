/*
 * An exception with no message or data, thrown when a registry key or value is missing.
 */
namespace PluralEyesVegas9
{
    using System;

    public class RegKeyMissingException : Exception
    {
        public RegKeyMissingException()
        {
        }

    }  // end class RegKeyMissingException
}
