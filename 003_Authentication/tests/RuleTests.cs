/*
 * Tests the authentication rules against a live test database. Each test seeds or ages rows with
 * raw SQL through TestDb.Sql, then checks only what the public managers report. Several tests
 * clear their own T3-prefixed rows first. The address book test restores the shared workspace list
 * in a finally block, so reruns start from the same state.
 */
using System;
using System.Linq;
using System.Reflection;
using Valraria.Authentication;
using Valraria.Authentication.Token;
using Xunit;

namespace Valraria.Authentication.Tests
{
    public class RuleTests
    {
        /// <summary>
        /// User id for every token, code and failure row these tests create.
        /// </summary>
        const string User = "T3RULE";

        [Fact]
        public void Expiry_IdleOrOldTokensExpiredCodesAndRefreshTokensAreRefused()
        {
            TokenManager manager = TokenManager.ConstructTokenManager(false);
            string idle = manager.GetToken(User, TestDb.Book, TestDb.Server, null, null, false);
            string aged = manager.GetToken(User, TestDb.Book, TestDb.Server, null, null, false);
            string live = manager.GetToken(User, TestDb.Book, TestDb.Server, null, null, false);
            // idle's refreshTime goes 11 minutes back and aged's createTime a day and a minute
            // back, while live is 9 minutes idle and 23 hours old. So the idle limit lies between
            // 9 and 11 minutes, and the lifetime lies between 23 hours and a day plus a minute.
            TestDb.Sql("UPDATE WebAPIToken SET refreshTime = @P1 WHERE token = @P0", idle, DateTime.UtcNow.AddMinutes(-11));
            TestDb.Sql("UPDATE WebAPIToken SET createTime = @P1 WHERE token = @P0", aged, DateTime.UtcNow.AddDays(-1).AddMinutes(-1));
            TestDb.Sql("UPDATE WebAPIToken SET refreshTime = @P1, createTime = @P2 WHERE token = @P0", live, DateTime.UtcNow.AddMinutes(-9), DateTime.UtcNow.AddHours(-23));
            // Expiry is checked through a manager built after the rows were changed; manager
            // itself still issues tokens further down.
            TokenManager fresh = TokenManager.ConstructTokenManager(false);
            Assert.True(fresh.IsTokenExpired(idle));
            Assert.True(fresh.IsTokenExpired(aged));
            Assert.False(fresh.IsTokenExpired(live));
            // GetUserId gives null for the expired tokens and the user id only for live.
            Assert.Null(new TokenReader().GetUserId(idle));
            Assert.Null(new TokenReader().GetUserId(aged));
            Assert.Equal(User, new TokenReader().GetUserId(live));

            string cs = TestDb.Connection(), refresh, rotated;
            var codes = new OAuthCodeManager(cs, "OAuth2Authorization");
            var refreshes = new OAuthRefreshTokenManager(cs, "OAuth2RefreshToken");
            string code = codes.GetOAuthCode("t3rule", 1, User, TestDb.Book, TestDb.Server, false, null, null);
            // The code is moved 5 seconds past its code_expiry, so IssueToken must return null.
            TestDb.Sql("UPDATE OAuth2Authorization SET code_expiry = @P1 WHERE code = @P0", code, DateTime.UtcNow.AddSeconds(-5));
            Assert.Null(codes.IssueToken(code, out refresh, "t3rule", manager, refreshes, false));
            // The failed exchange yields no usable refresh token, so one is issued directly and
            // expired the same way.
            refresh = refreshes.GetRefreshToken(User, TestDb.Book, TestDb.Server, "t3rule", 1, false, false);
            TestDb.Sql("UPDATE OAuth2RefreshToken SET refresh_token_expiry = @P1 WHERE refresh_token = @P0", refresh, DateTime.UtcNow.AddSeconds(-5));
            // An expired refresh token gives neither an access token nor a rotated refresh token.
            Assert.Null(refreshes.IssueNewAccessToken(refresh, "t3rule", out rotated, manager));
            Assert.Null(rotated);
        }

        [Fact]
        public void Pkce_ChallengeIsKeptWithTheCodeAndFlaggedOnTheRefreshToken()
        {
            string cs = TestDb.Connection(), refresh;
            var codes = new OAuthCodeManager(cs, "OAuth2Authorization");
            var refreshes = new OAuthRefreshTokenManager(cs, "OAuth2RefreshToken");
            TokenManager tokens = TokenManager.ConstructTokenManager(false);
            string challenge = "E9Melhoa2OwvFrEMTJguCHaoeK1t8URWbuGJSstw-cM";
            // The code is issued with a challenge and method S256, and GetCodeChallenge must
            // return that exact challenge.
            string code = codes.GetOAuthCode("t3rule", 1, User, TestDb.Book, TestDb.Server, false, challenge, "S256");
            Assert.Equal(challenge, codes.GetCodeChallenge(code));
            // Passing true marks the resulting refresh token, which GetPKCE reads back. A code
            // without a challenge, exchanged with false, stays unmarked.
            Assert.NotNull(codes.IssueToken(code, out refresh, "t3rule", tokens, refreshes, true));
            Assert.True(refreshes.GetPKCE(refresh));
            code = codes.GetOAuthCode("t3rule", 1, User, TestDb.Book, TestDb.Server, false, null, null);
            Assert.NotNull(codes.IssueToken(code, out refresh, "t3rule", tokens, refreshes, false));
            Assert.False(refreshes.GetPKCE(refresh));
            // A refresh token never issued reads as false rather than failing.
            Assert.False(refreshes.GetPKCE("0000000000000000000s"));
        }

        [Fact]
        public void Lockout_StartsAtMaxAttemptsAndEndsAfterTheDuration()
        {
            // Leftover failures are deleted so the count starts at zero.
            LoginManager.DeleteFailureAttemptUserInfo(false, "T3Lock", User);
            Assert.Equal(FailureUserInfo.Not_LockedOut, LoginManager.IsLockedout(false, "T3Lock", User, 3, 15));
            LoginManager.AddFailureAttemptUserInfo(false, "T3Lock", FailureUserInfo.API_APP_NAME, User);
            LoginManager.AddFailureAttemptUserInfo(false, "T3Lock", FailureUserInfo.API_APP_NAME, User);
            // Two failures against a maximum of 3 are no lockout; the third starts one.
            Assert.Equal(FailureUserInfo.Not_LockedOut, LoginManager.IsLockedout(false, "T3Lock", User, 3, 15));
            LoginManager.AddFailureAttemptUserInfo(false, "T3Lock", FailureUserInfo.API_APP_NAME, User);
            Assert.Equal(FailureUserInfo.Excess_MaxAttempt_NOT_Passed_Duration, LoginManager.IsLockedout(false, "T3Lock", User, 3, 15));
            // Backdating the rows 16 minutes puts them past a 15 minute duration but inside a 20
            // minute one.
            TestDb.Sql("UPDATE Login_Failures_Tbl SET Create_Date = @P1 WHERE [Database] = @P0", "T3Lock", DateTime.UtcNow.AddMinutes(-16));
            Assert.Equal(FailureUserInfo.Excess_MaxAttempt_And_Passed_Duration, LoginManager.IsLockedout(false, "T3Lock", User, 3, 15));
            Assert.Equal(FailureUserInfo.Excess_MaxAttempt_NOT_Passed_Duration, LoginManager.IsLockedout(false, "T3Lock", User, 3, 20));
            LoginManager.DeleteFailureAttemptUserInfo(false, "T3Lock", User);
        }

        [Fact]
        public void Lockout_FailuresTableIsCreatedWhenMissing()
        {
            TestDb.Sql("DROP TABLE Login_Failures_Tbl");
            // If failuresTableCreated is renamed, GetField returns null and SetValue throws
            // NullReferenceException.
            typeof(LoginManager).GetField("failuresTableCreated", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, false);
            LoginManager.CreateFailuresTableIfNotExist(false);
            LoginManager.AddFailureAttemptUserInfo(false, "T3Create", FailureUserInfo.API_APP_NAME, User);
            // One failure counting as exactly 1 shows the rebuilt table starts empty.
            Assert.Equal(1, LoginManager.GetFailureUserInfo(false, "T3Create", User).NumFailures);
            LoginManager.DeleteFailureAttemptUserInfo(false, "T3Create", User);
        }

        [Fact]
        public void SecuritySettings_ComeInPairsFromTheWorkspaceElseDefaults()
        {
            // Old rows are removed so a rerun does not insert duplicates.
            TestDb.Sql("DELETE FROM MaConfig WHERE eSection IN ('T3Secure', 'T3Half')");
            TestDb.Sql("INSERT INTO MaConfig (eFile, eSection, eKey, eValue) VALUES ('', 'T3Secure', 'Failure_Max_Attempt', '4'), ('', 'T3Secure', 'Failure_Lockout_Duration', '9'), " +
                "('', 'T3Secure', 'Password_Min_Length', '10'), ('', 'T3Secure', 'Password_Min_Character_Sets', '3'), ('', 'T3Secure', 'Password_Use_Blacklist', '0'), " +
                "('', 'T3Half', 'Failure_Lockout_Duration', '9'), ('', 'T3Half', 'Password_Min_Length', '10')");
            int attempts, duration, length, sets;
            bool blacklist;
            // T3Secure is read as t3secure, so the section lookup ignores case;
            // Password_Use_Blacklist '0' reads as false.
            LoginManager.ReadSecuritySettings(false, "t3secure", out attempts, out duration, out length, out sets, out blacklist);
            Assert.Equal(new object[] { 4, 9, 10, 3, false }, new object[] { attempts, duration, length, sets, blacklist });
            // T3Half has one key of each pair (duration without max attempts, length without
            // character sets). Yet all five results are the defaults 5, 30, 6, 1 and true, so a
            // lone key is not used.
            LoginManager.ReadSecuritySettings(false, "T3Half", out attempts, out duration, out length, out sets, out blacklist);
            Assert.Equal(new object[] { 5, 30, 6, 1, true }, new object[] { attempts, duration, length, sets, blacklist });
        }

        [Fact]
        public void PasswordRules_ClampedLimitsCharacterClassesAndExactWeakList()
        {
            // A minimum of 3 is raised: 5 characters fail and 6 pass.
            Assert.False(PasswordValidation.Validate("Ab1xy", 3, 1, false));
            Assert.True(PasswordValidation.Validate("Ab1xyz", 3, 1, false));
            // A minimum of 500 is lowered to 128: 128 characters pass and 127 fail.
            Assert.True(PasswordValidation.Validate(new string('a', 128), 500, 1, false));
            Assert.False(PasswordValidation.Validate(new string('a', 127), 500, 1, false));
            // Requiring 7 sets still passes with four classes, so the requirement is capped at no
            // more than four. With 4 required, a password lacking a symbol fails.
            Assert.True(PasswordValidation.Validate("aB3$aaaa", 6, 7, false));
            Assert.False(PasswordValidation.Validate("aB3aaaaa", 6, 4, false));
            // The accented letter counts as a second set beside b to f.
            Assert.True(PasswordValidation.Validate("ébcdef", 6, 2, false));
            // qwerty123 is refused but Qwerty123 passes, so the weak list matches exactly, case
            // included.
            Assert.False(PasswordValidation.Validate("qwerty123", 6, 1, true));
            Assert.True(PasswordValidation.Validate("Qwerty123", 6, 1, true));
        }

        [Fact]
        public void AddressBooks_OnlyListedCompleteSqlServerWorkspaces()
        {
            const string list = "SELECT eValue FROM MaConfig WHERE eFile = '' AND eSection = 'Global Settings' AND eKey = 'COMMON_WORKSPACES'";
            const string setList = "UPDATE MaConfig SET eValue = @P0 WHERE eFile = '' AND eSection = 'Global Settings' AND eKey = 'COMMON_WORKSPACES'";
            // The current workspace list is kept for the finally block.
            string workspaces = (string)TestDb.Sql(list);
            TestDb.Sql("DELETE FROM MaConfig WHERE eSection IN ('T3Books', 'T3Access', 'T3Partial', 'T3Unlisted', 'T3Other')");
            // Only T3Books meets every requirement: T3Access has type Access, T3Partial an empty
            // display name, and T3Unlisted is never listed.
            foreach (var ws in new[] { new[] { "T3Books", "SqlServer", "T3 Books" }, new[] { "T3Access", "Access", "T3 Access" },
                new[] { "T3Partial", "SqlServer", "" }, new[] { "T3Unlisted", "SqlServer", "T3 Unlisted" } })
                TestDb.Sql("INSERT INTO MaConfig (eFile, eSection, eKey, eValue) VALUES ('', @P0, 'DB_NAME', @P1), ('', @P0, 'DB_SERVER', @P2), " +
                    "('', @P0, 'DB_SYS_TYPE', @P3), ('', @P0, 'DB_USERFRIENDLY_NAME', @P4), ('', @P0, 'USE_NT_AUTHENTICATION', 'no')",
                    ws[0], ws[0] + "Db", TestDb.Server, ws[1], ws[2]);
            // A section of another file is no workspace.
            TestDb.Sql("INSERT INTO MaConfig (eFile, eSection, eKey, eValue) VALUES ('T3.ini', 'T3Other', 'DB_NAME', 'T3OtherDb'), ('T3.ini', 'T3Other', 'DB_SERVER', @P0), " +
                "('T3.ini', 'T3Other', 'DB_SYS_TYPE', 'SqlServer'), ('T3.ini', 'T3Other', 'DB_USERFRIENDLY_NAME', 'T3 Other')", TestDb.Server);
            try
            {
                // The list names T3.Books and holds blank entries, yet T3Books is expected, so
                // that entry still matches its section.
                TestDb.Sql(setList, workspaces + ",T3.Books,,T3Access,T3Partial,T3Other,");
                var books = LoginManager.GetDatabaseList(false);
                // Single demands exactly one T3 database, so the Access, partial, unlisted and
                // other-file sections must all be left out.
                DatabaseInfo t3 = books.Single(b => b.Database.StartsWith("T3"));
                Assert.Equal(new object[] { "T3BooksDb", "T3 Books", false }, new object[] { t3.Database, t3.DisplayName, t3.WindowsAuthentication });
                // Display names come back in current-culture order.
                Assert.Equal(books.Select(b => b.DisplayName).OrderBy(n => n, StringComparer.CurrentCulture), books.Select(b => b.DisplayName));
                // Lookup by id ignores case and returns null for the Access and unlisted
                // workspaces.
                Assert.Equal("T3BooksDb", LoginManager.GetDatabaseByDatabaseId("t3books", false).Database);
                Assert.Null(LoginManager.GetDatabaseByDatabaseId("T3Access", false));
                Assert.Null(LoginManager.GetDatabaseByDatabaseId("T3Unlisted", false));
            }
            finally
            {
                TestDb.Sql(setList, workspaces);
            }
        }
    }
}
