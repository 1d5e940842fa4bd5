/*
 * Keeps one current unit of work per thread in a ThreadStatic field; each thread starts with null
 * and sees only its own value.
 */
using System;
using Brinofen.Common.Interfaces.Persistence;

namespace Brinofen.Common.Persistence
{
    public class UnitOfWorkThreadStaticStorage : IUnitOfWorkStorage
    {
        [ThreadStatic]
        private static IUnitOfWork uow;
        
        public IUnitOfWork Current
        {
            get { return uow; }
            set { uow = value; }
        }
    }
}
