/*
 * Signals a broken library by its type alone, carrying no message or data.
 */
using System;

namespace RallaVik.DMF.WPFExtensions.FileOperations;

public class BrokenLibraryException : Exception
{
    public BrokenLibraryException() : base()
    {
    }
}
