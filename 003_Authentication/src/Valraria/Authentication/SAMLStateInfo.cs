using System;
using System.Web;

namespace Valraria.Authentication
{
    /// <summary>
    /// Holds single sign-on request state and the redirect until state_expiry.
    /// </summary>
    class SAMLStateInfo
    {

        public SAMLStateInfo()
        {
        }

        internal string RequestState { get; set; }
        internal string Redirect { get; set; }
        internal DateTime state_expiry { get; set; }

        /// <summary>
        /// Whether the current UTC time is past the state expiry time
        /// </summary>
        internal bool isExpired()
        {
            var now = DateTime.UtcNow;
            if (now > state_expiry)
                return true;

            return false;
        }

    }
}
