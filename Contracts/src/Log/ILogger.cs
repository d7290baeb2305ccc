/*
 * Declares a logger that creates a log from a path and file name and writes text or exceptions,
 * each with a bool result.
 */
using System;

namespace Contracts.Log {
    public interface ILogger {
        string LogFile { get; }

        bool WriteContent( string ToWrite );

        bool WriteContent( Exception Ex );

        bool CreateNewLog( string Path, string FileName );
    }
}
