/*
 * Integration tests for the rental grid page against the running web host. The Site fixture starts
 * the host when it does not answer, seeds contacts, videos and rentals over ODBC under the T001
 * prefix, and deletes them again when it is disposed. xUnit builds the fixture once before the
 * first test and disposes it after the last, so all three tests share the seeded rows. Each test
 * instance logs in first, keeping the session cookie in its own container. It then posts a contact
 * key to WebForm1.aspx and scrapes the gridVideos table with regular expressions.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Xunit;

namespace CustomActionVideos.Tests
{
    /// <summary>
    /// The page as the host serves it (start.sh: nginx + fastcgi-mono-server4), with the test's own contacts
    /// (Client_Id T001), videos and rentals (Custom_Id T001-...) in the address book.
    /// </summary>
    public class Site : IDisposable
    {
        /// <summary>
        /// Base of every request and of the startup probe; page names are appended directly after
        /// the trailing slash.
        /// </summary>
        public const string Url = "http://127.0.0.1:8081/";
        private readonly string m_start;
        /// <summary>
        /// True only when this fixture ran the start script, so Dispose stops a host it started and
        /// leaves an already running host alone.
        /// </summary>
        private readonly bool m_started;

        public Site()
        {
            // Walks up from the test binary folder until a folder holding build.sh turns up.
            // TrimEnd('/') makes GetDirectoryName drop the last path segment instead of only the
            // trailing slash.
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "build.sh")))
                root = Path.GetDirectoryName(root.TrimEnd('/'));
            m_start = Path.Combine(root, "001_CustomActionVideos", "start.sh");
            // Set only when unset, so an outside setting wins; the VideoStore DSN in Sql is
            // resolved through this file.
            if (Environment.GetEnvironmentVariable("ODBCINI") == null)
                Environment.SetEnvironmentVariable("ODBCINI", Path.Combine(root, ".work", "crm", "odbc.ini"));
            // Any WebException counts as "not running", including an error status returned by a
            // host that is up. In either case the start script runs.
            try { using (WebClient client = new WebClient()) client.DownloadString(Url + "Login.aspx"); }
            catch (WebException)
            {
                Run("");
                m_started = true;
            }

            // Clears leftovers of an earlier aborted run first, so the inserts below add no
            // duplicate keys or extra rows.
            Clean();
            foreach (object[] v in new[] { new object[] { "T001-V1", "T001 Alien", "Ridley Scott", 1979, "R", "Horror", 1 },
                                           new object[] { "T001-V2", "T001 Heat", "Michael Mann", 1995, "R", "Crime", 0 } })
                Sql("INSERT INTO Custom_Independent (App_Id, Custom_Id, Name, Text1, Number1, Text2, Text4, Number2) " +
                    "VALUES ('PELRAVEL_BPViewPlugins_Video', ?, ?, ?, ?, ?, ?, ?)", v);
            // Four contacts numbered 0 to 3. Contacts 0, 1 and 3 get rentals and contact 2 gets
            // none.
            for (int n = 0; n <= 3; n++)
                Sql("INSERT INTO Contacts (Client_Id, Contact_Number, Last_Name) VALUES ('T001', ?, ?)", n, "Test " + n);
            Rental("T001-R01", 0, "T001-V1", new DateTime(2026, 11, 2), new DateTime(2026, 11, 4));
            Rental("T001-R02", 0, "T001-V2", new DateTime(2026, 12, 1), null);
            // Contact 1 gets seven rentals on days 1 to 7 of one month; the pager test expects
            // them split five and two.
            for (int i = 1; i <= 7; i++)
                Rental("T001-R1" + i, 1, "T001-V1", new DateTime(2026, 10, i), null);
            // This rental points at a video id with no Custom_Independent row; the third test
            // expects it to be left out of the grid.
            Rental("T001-R31", 3, "T001-GONE", new DateTime(2026, 12, 1), null);
            Rental("T001-R32", 3, "T001-V2", new DateTime(2026, 12, 2), null);
        }

        /// <summary>
        /// The due date (Date2) is always the rental date plus three days. A null returned date
        /// boxes to null, so ?? swaps in DBNull.Value, which the ODBC parameter sends as SQL NULL.
        /// </summary>
        private static void Rental(string id, int contact, string video, DateTime rented, DateTime? returned)
        {
            Sql("INSERT INTO Custom_Child (App_Id, Custom_Id, Client_Id, Client_Number, Text1, Date1, Date2, Date3) " +
                "VALUES ('PELRAVEL_BPViewPlugins', ?, 'T001', ?, ?, ?, ?, ?)",
                id, contact, video, rented, rented.AddDays(3), (object)returned ?? DBNull.Value);
        }

        /// <summary>
        /// Deletes only rows carrying the T001 prefix or client id, leaving the rest of the address
        /// book as it was.
        /// </summary>
        private static void Clean()
        {
            Sql("DELETE FROM Custom_Child WHERE Custom_Id LIKE 'T001-%'");
            Sql("DELETE FROM Custom_Independent WHERE Custom_Id LIKE 'T001-%'");
            Sql("DELETE FROM Contacts WHERE Client_Id = 'T001'");
        }

        private static void Sql(string sql, params object[] values)
        {
            using (OdbcConnection con = new OdbcConnection("DSN=VideoStore"))
            using (OdbcCommand cmd = new OdbcCommand(sql, con))
            {
                foreach (object value in values)
                    cmd.Parameters.AddWithValue("@p" + cmd.Parameters.Count, value);
                con.Open();
                cmd.ExecuteNonQuery();
            }
        }

        private void Run(string argument)
        {
            // Quotes the script path so a path with spaces stays one bash argument. A nonzero exit
            // fails the fixture, and with it every test.
            using (Process p = Process.Start(new ProcessStartInfo("bash", "\"" + m_start + "\" " + argument) { UseShellExecute = false }))
            {
                p.WaitForExit();
                Assert.Equal(0, p.ExitCode);
            }
        }

        /// <summary>
        /// Seeded rows are removed even when the host was already running before the tests.
        /// </summary>
        public void Dispose()
        {
            Clean();
            if (m_started)
                Run("stop");
        }
    }

    public class WebForm1Tests : IClassFixture<Site>
    {
        /// <summary>
        /// xUnit makes a new class instance for each test, so each test logs in with its own
        /// session cookies.
        /// </summary>
        private readonly CookieContainer m_cookies = new CookieContainer();

        public WebForm1Tests(Site site)
        {
            // Log in through the CRM web stand-in page: it keeps the login string and the AddressBookMaster in the session.
            string page = Post("Login.aspx", "AddressBook", "Video Store", "UserId", "SALES", "Password", "sales");
            // The login response must carry the value T001:0, which shows the session sees the
            // seeded contacts.
            Assert.Contains("value=\"T001:0\"", page);
        }

        /// <summary>
        /// The fields alternate name, value, name, value; an odd count reads past the end and
        /// throws. GetResponse throws on an error status, so a failing page fails the test.
        /// </summary>
        private string Post(string page, params string[] fields)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(Site.Url + page);
            request.Method = "POST";
            request.CookieContainer = m_cookies;
            request.ContentType = "application/x-www-form-urlencoded";
            StringBuilder form = new StringBuilder();
            for (int i = 0; i < fields.Length; i += 2)
                form.Append(i == 0 ? "" : "&").Append(Uri.EscapeDataString(fields[i])).Append('=').Append(Uri.EscapeDataString(fields[i + 1]));
            byte[] body = Encoding.UTF8.GetBytes(form.ToString());
            using (Stream s = request.GetRequestStream())
                s.Write(body, 0, body.Length);
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                return reader.ReadToEnd();
        }

        /// <summary>The data rows of gridVideos (header and pager left out).</summary>
        private static List<string[]> Rows(string html)
        {
            // The lazy match ends at the first </table> after the grid's opening tag.
            string table = Regex.Match(html, "<table[^>]*id=\"gridVideos\".*?</table>", RegexOptions.Singleline).Value;
            // Keeps only rows with exactly nine cells whose first cell is not the Title header.
            // Empty cells render as a non-breaking space, which HtmlDecode turns into U+00A0;
            // trimming it lets a missing return date compare as "".
            return Regex.Matches(table, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast<Match>()
                .Select(row => Regex.Matches(row.Groups[1].Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Cast<Match>()
                    .Select(cell => WebUtility.HtmlDecode(cell.Groups[1].Value).Trim('\u00a0')).ToArray())
                .Where(cells => cells.Length == 9 && cells[0] != "Title").ToList();
        }

        [Fact]
        public void ListsOneRowPerRentalOfThePostedContact()
        {
            List<string[]> rows = Rows(Post("WebForm1.aspx", "CurrentKey", "T001:0"));

            Assert.Equal(2, rows.Count);
            // The two middle dates are the due date (rental plus three days, from Rental) and the
            // returned date, in month/day/year without leading zeros.
            Assert.Equal(new[] { "T001 Alien", "Ridley Scott", "1979", "R", "Horror", "In", "11/2/2026", "11/5/2026", "11/4/2026" }, rows[0]);
            Assert.Equal(new[] { "T001 Heat", "Michael Mann", "1995", "R", "Crime", "Out", "12/1/2026", "12/4/2026", "" }, rows[1]);
        }

        [Fact]
        public void PagerMovesToTheSecondPageOfTheSameContact()
        {
            string first = Post("WebForm1.aspx", "CurrentKey", "T001:1");
            // Takes the control name out of the pager link labelled 2; the page renders its quotes
            // as &#39;.
            string target = Regex.Match(first, "__doPostBack\\(&#39;([^&]+)&#39;,&#39;&#39;\\)\">2<").Groups[1].Value;
            List<string> fields = new List<string>();
            // Replays every hidden input so the postback is accepted, with __EVENTTARGET set to
            // the pager control. The regex needs type, then name, then value in that order, and
            // each value is HTML-decoded because it is rendered encoded.
            foreach (Match hidden in Regex.Matches(first, "<input type=\"hidden\" name=\"([^\"]*)\"[^>]*value=\"([^\"]*)\""))
                fields.AddRange(new[] { hidden.Groups[1].Value, hidden.Groups[1].Value == "__EVENTTARGET" ? target : WebUtility.HtmlDecode(hidden.Groups[2].Value) });
            string second = Post("WebForm1.aspx", fields.ToArray());

            Assert.Equal(5, Rows(first).Count);
            Assert.Equal(2, Rows(second).Count);
            // Ordering by length before text puts day 9 ahead of day 10, which plain text order
            // would not. Here all seven days have one digit.
            Assert.Equal(Enumerable.Range(1, 7).Select(d => "10/" + d + "/2026"),
                Rows(first).Concat(Rows(second)).Select(r => r[6]).OrderBy(d => d.Length).ThenBy(d => d));
        }

        [Fact]
        public void RentalWhoseVideoIsGoneIsLeftOut()
        {
            List<string[]> rows = Rows(Post("WebForm1.aspx", "CurrentKey", "T001:3"));

            // Assert.Single also fails when the count is anything but one.
            Assert.Equal("T001 Heat", Assert.Single(rows)[0]);
        }
    }
}
