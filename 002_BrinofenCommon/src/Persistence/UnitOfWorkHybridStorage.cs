/*
 * Keeps the current unit of work in HttpContext.Items while a web request is in progress.
 * Otherwise, such as on background threads, it uses a per-thread static field.
 */
using System;
using System.Web;
using Brinofen.Common.Interfaces.Persistence;

namespace Brinofen.Common.Persistence
{
    public class UnitOfWorkHybridStorage : IUnitOfWorkStorage
    {
        /// <summary>
        /// Each thread has its own copy, starting null; it is not read or written while
        /// HttpContext.Current is set.
        /// </summary>
        [ThreadStatic]
        private static IUnitOfWork _fallback;
        private const string Key = "CurrentUnitOfWork";

        public IUnitOfWork Current
        {
            get
            {
                HttpContext context = HttpContext.Current;
                if (context != null)
                {
                    return context.Items[Key] as IUnitOfWork;
                }
                else
                {
                    return _fallback;
                }
            }
            set
            {
                HttpContext context = HttpContext.Current;
                if (context != null)
                {
                    context.Items[Key] = value;
                }
                else
                {
                    _fallback = value;
                }
            }
        }
    }
}
