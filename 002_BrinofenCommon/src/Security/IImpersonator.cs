/*
 * Disposable impersonation handle, where Successful reports whether impersonation took effect.
 */
using System;

namespace Brinofen.Common.Security
{
    public interface IImpersonator : IDisposable
    {
        bool Successful { get; }
    }
}
