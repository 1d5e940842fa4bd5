/*
 * Keeps the current unit of work in HttpContext.Items, so it lives for one web request and needs a
 * current HttpContext.
 */
using System.Web;
using Brinofen.Common.Interfaces.Persistence;

namespace Brinofen.Common.Persistence
{
    public class UnitOfWorkHttpContextStorage : IUnitOfWorkStorage
    {
        private const string Key = "CurrentUnitOfWork";

        public IUnitOfWork Current
        {
            get { return HttpContext.Current.Items[Key] as IUnitOfWork; }
            set { HttpContext.Current.Items[Key] = value; }
        }
    }
}
