using System;

namespace RallaVik.SharePoint.WebServices.Core
{
    public interface IAuthenticationCache
    {
        bool Contains(Uri path);
        void Remove(Uri path);
        void Clear();
    }
}
