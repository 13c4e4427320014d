/*
 * Exception types for login and account failures, unavailable or incompatible databases, token
 * storage, missing administrator rights and password rules. Each passes a fixed message to
 * Exception except LockedOutException, which keeps the framework's default message; LoginException
 * and LoginDisabledException also carry the user id given to them, and
 * CompatibleDbVersionException carries a detail string.
 */
using System;

namespace Valraria.Authentication
{
    /// <summary>
    /// The parameterless base constructor is used, so Message is the generic text Exception
    /// supplies rather than one naming the lockout.
    /// </summary>
    public class LockedOutException : Exception
    {
        public LockedOutException() 
        {
        }
    }

    public class NtAuthenticationException : Exception
    {
        public NtAuthenticationException() : base("You have no Valraria user associated with your Windows Account.")
        {
        }
    }

    public class LoginException : Exception
    {
        public string UserId;

        /// <summary>
        /// The message is the same for every id, so the failing id is reachable only through the
        /// public UserId field.
        /// </summary>
        public LoginException(string UID) : base("Unable to log in to the Address Book with the given User ID and Password.")
        {
            UserId = UID;
        }
    }

    public class LoginDisabledException : Exception
    {
        public string UserId;

        public LoginDisabledException(string UID) : base("This User ID is disabled in this Address Book. Please see your Valraria Administrator for more details.")
        {
            UserId = UID;
        }
    }

    public class CompatibleDbVersionException : Exception
    {
        public string ErrorDetail;
        /// <summary>
        /// sDetail is stored in ErrorDetail only; it is not added to Message, so code that shows
        /// Message alone loses it.
        /// </summary>
        public CompatibleDbVersionException(string sDetail) : base("Unable to login to an Address Book with an incompatible database version.")
        {
            ErrorDetail = sDetail;
        }
    }

    public class DBNotAvailableException : Exception
    {
        public DBNotAvailableException() : base("The database is not available or it requires an upgrade")
        {
        }
    }

    public class TokenInsertException : Exception
    {
        public TokenInsertException() : base("Unable to store an identity token")
               {
               }
    }



    public class AdministratorRoleException : Exception
    {
        public AdministratorRoleException() : base("Unable to complete the operation as the current user is not an Administrator.")
        {
        }
    }

    public class PasswordComplexityException : Exception
    {
        public PasswordComplexityException() : base("Your password does not meet the minimum complexity requirements.  You must change your password in Web Access before logging in.")
        {
        }
    }

    public class PasswordMustChangeException : Exception
    {
        public PasswordMustChangeException() : base("You must change your password in Web Access before logging in.")
        {
        }
    }

}
