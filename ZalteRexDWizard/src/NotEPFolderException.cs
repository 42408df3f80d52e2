/*
 * Exception with no members of its own, so handlers can tell it apart only by its type.
 */
using System;

namespace ZalteRex.DWizard
{
    public class NotEPFolderException : Exception
    {
    }
}
