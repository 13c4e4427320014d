/*
 * Checks a candidate password against a minimum length, a count of character classes and,
 * optionally, a set of known passwords loaded from an embedded resource. Validate first forces the
 * caller's policy into fixed bounds, then applies the three checks in order and returns false at
 * the first one that fails. The known-password set is built on first use and shared by all later
 * calls in the process.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Valraria.Authentication
{
    public class PasswordValidation
    {
        public static bool DefaultUseBlacklist = true;
        public static int DefaultPasswordMinLength = 6;
        public static int DefaultPasswordMinCharacterSets = 1;
        /// <summary>
        /// Bounds that Validate forces the caller's policy into: minimum length from 6 to 128, and
        /// character classes from 1 to 4.
        /// </summary>
        public static int MinimumPasswordMinLength = 6;
        public static int MinimumPasswordMinCharacterSets = 1;
        public static int MaximumPasswordMinLength = 128;
        public static int MaximumPasswordMinCharacterSets = 4;
        private static Object HashBuildLock = new object();
        private static HashSet<string> KnownPassword = null;

        /// <summary>
        /// Example: minLength 3 and minCharacterSets 9 become 6 and 4, so "Ab1!xy" still passes the
        /// length and class checks with six characters and four classes. Password must be non-null,
        /// and Length counts UTF-16 code units.
        /// </summary>
        internal static bool Validate(string Password, int minLength, int minCharacterSets, bool usePasswordBlacklist)
        {
            if (minLength < MinimumPasswordMinLength)
            {
                minLength = MinimumPasswordMinLength;
            }
            if (minLength > MaximumPasswordMinLength)
            {
                minLength = MaximumPasswordMinLength;
            }
            if (minCharacterSets < MinimumPasswordMinCharacterSets)
            {
                minCharacterSets = MinimumPasswordMinCharacterSets;
            }
            if (minCharacterSets > MaximumPasswordMinCharacterSets)
            {
                minCharacterSets = MaximumPasswordMinCharacterSets;
            }
            if (Password.Length < minLength)
            {
                return false;
            }

            int charCount = CountCharSets(Password);
            if (charCount < minCharacterSets)
            {
                return false;
            }

            if (usePasswordBlacklist)
            {
                if (KnownWeakPassword(Password))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns 0 to 4, one point for each class present at least once. Example: "abc123!"
        /// scores lowercase 1, uppercase 0, digit 1 and other 1, for a total of 3.
        /// </summary>
        private static int CountCharSets(string word)
        {
            int charcount = 0;
            charcount += LowercaseInstance(word);
            charcount += UppercaseInstance(word);
            charcount += NumberInstance(word);
            charcount += PunctuationInstance(word);
            return charcount;
        }

        private static int LowercaseInstance(string word)
        {
            foreach (char c in word)
            {
                if (c >= 'a' && c <= 'z') return 1;
            }
            return 0;
        }

        private static int UppercaseInstance(string word)
        {
            foreach (char c in word)
            {
                if (c >= 'A' && c <= 'Z') return 1;
            }
            return 0;
        }
        private static int NumberInstance(string word)
        {
            foreach (char c in word)
            {
                if (c >= '0' && c <= '9') return 1;
            }
            return 0;
        }

        /// <summary>
        /// Counts any character that is not an ASCII letter or digit, so spaces and non-ASCII
        /// letters such as 'é' land in this class.
        /// </summary>
        private static int PunctuationInstance(string word)
        {
            foreach (char c in word)
            {
                if ((c < 'a' || c > 'z')
                    && (c < 'A' || c > 'Z')
                    && (c < '0' || c > '9'))
                {
                    return 1;
                }
            }
            return 0;
        }

        /// <summary>
        /// On the first call, the set is filled under HashBuildLock from the resource's entries
        /// split on '\n', with empty entries dropped. The lookup itself is an exact, case-sensitive
        /// match.
        /// </summary>
        private static bool KnownWeakPassword(string word)
        {

            lock (HashBuildLock)
            {
                if (KnownPassword == null)
                {
                    KnownPassword = new HashSet<string>();
                    using (Stream stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Valraria.Authentication.Resources.100kpasswords.txt"))
                    using (StreamReader sr = new StreamReader(stream))
                    {
                        string pwds = sr.ReadToEnd();
                        string[] pwdarray = pwds.Split(new char[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
                        foreach (string pwd in pwdarray)
                        {
                            KnownPassword.Add(pwd);
                        }
                    }
                }
            }
            return KnownPassword.Contains(word);
        }

    }
}
