// Stands in for Rebex's log interface (Rebex.ILogWriter, Rebex.LogLevel): Rebex.Net.Sftp writes
// its Info and Error lines to the ILogWriter set on it.
using System;

namespace Rebex
{
    // Rising order: a writer set to a level keeps that level and those above it.
    public enum LogLevel { Verbose, Debug, Info, Error }

    public interface ILogWriter
    {
        LogLevel Level { get; set; }
        void Write(LogLevel level, Type objectType, int objectId, string area, string message);
        void Write(LogLevel level, Type objectType, int objectId, string area, string message, byte[] buffer, int offset, int length);
    }
}
