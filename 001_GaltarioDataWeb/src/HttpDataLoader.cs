/*
 * Sends HTTP requests and turns the answers into one DataTable whose columns grow as rows bring
 * new names. Load drives the work. Request fetches the text, and then the content type or the
 * text's first characters choose AddJson, AddHtml or AddXml. Each of these builds one
 * name-to-value dictionary per row and passes it to AddRow. Only AddJson returns a next-page link,
 * so only JSON answers can span several pages. ToValue turns JSON int, long and decimal numbers
 * into Double and date-shaped strings from JSON or XML into DateTime.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;
using System.Xml.Linq;

namespace Galtario.Data.Web
{
    /// <summary>
    /// Sends HTTP requests and turns JSON, XML and HTML answers into tables.
    /// </summary>
    public static class HttpDataLoader
    {
        /// <summary>
        /// Column that holds an OData entity's edit link.
        /// </summary>
        public const string EditLinkColumn = "_EditLink";

        /// <summary>
        /// Sends one request and returns the answer's text, also for an error status; only a
        /// failed connection throws. user and password, when given, go as Basic authentication.
        /// </summary>
        public static string Request(string method, string url, string contentType, string body,
            string user, string password, int timeout, out int statusCode, out string responseType)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = method;
            // The timeout is given in seconds and HttpWebRequest wants milliseconds, so 30 becomes
            // 30000; zero or a negative value waits without limit.
            request.Timeout = timeout > 0 ? timeout * 1000 : System.Threading.Timeout.Infinite;
            // The q weights rank JSON first, then XML, then any other type.
            request.Accept = "application/json, application/xml;q=0.9, */*;q=0.8";
            // The Basic header is built by hand from "user:password" in UTF-8 and Base64, so it
            // goes out with this request instead of waiting for a challenge; an empty user sends
            // no credentials.
            if (!string.IsNullOrEmpty(user))
            {
                request.Headers[HttpRequestHeader.Authorization] = "Basic " +
                    Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
            }
            // A null body sends no content at all, while an empty string still sends ContentLength
            // 0.
            if (body != null)
            {
                var bytes = Encoding.UTF8.GetBytes(body);
                request.ContentType = contentType;
                request.ContentLength = bytes.Length;
                // The body has to be written and the stream closed before GetResponse sends the
                // request.
                using (var stream = request.GetRequestStream())
                {
                    stream.Write(bytes, 0, bytes.Length);
                }
            }
            HttpWebResponse response;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse)
            {
                response = (HttpWebResponse)ex.Response;
            }
            using (response)
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                statusCode = (int)response.StatusCode;
                // A missing content type becomes empty text, so the Contains checks in Load never
                // see null.
                responseType = response.ContentType ?? string.Empty;
                return reader.ReadToEnd();
            }
        }

        /// <summary>
        /// Reads up to pages pages from url, following the next links of JSON answers, and returns
        /// the rows found under rootPath (names separated by dots or slashes), or in the first list
        /// of the answer.
        /// </summary>
        public static DataTable Load(string url, string rootPath, int pages, string user, string password, int timeout)
        {
            // The invariant locale fixes how the table compares and sorts strings, whatever the
            // machine culture is.
            var table = new DataTable("Data") { Locale = CultureInfo.InvariantCulture };
            // The loop ends after the given number of pages or as soon as url is null or empty.
            // For example, pages 3 with a JSON answer that has no next link stops after page 1,
            // and pages 0 returns an empty table.
            for (int page = 1; page <= pages && !string.IsNullOrEmpty(url); page++)
            {
                int status;
                string type;
                var text = Request("GET", url, null, null, user, password, timeout, out status, out type);
                // Request never throws on an error status, so Load does it here. The message holds
                // the status, the URL and the answer text, and rows from earlier pages are not
                // returned.
                if (status >= 400)
                {
                    throw new WebException(string.Format(CultureInfo.InvariantCulture, "{0} {1}\r\n{2}", status, url, text));
                }
                var trimmed = text.TrimStart();
                // The content type is checked first; a body starting with { or [ is still read as
                // JSON under any other type.
                if (type.Contains("json") || trimmed.StartsWith("{") || trimmed.StartsWith("["))
                {
                    // MaxJsonLength is raised past the serializer's default limit so large pages
                    // can deserialize. The next link returned becomes the URL of the following
                    // page, and null ends the loop.
                    url = AddJson(table, new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.DeserializeObject(text), rootPath);
                }
                else if (type.Contains("html") || Regex.IsMatch(trimmed, "^(<!DOCTYPE html|<html)", RegexOptions.IgnoreCase))
                {
                    AddHtml(table, text);
                    // HTML answers have no paging here, so this is the last page.
                    url = null;
                }
                else
                {
                    // XDocument.Parse throws on any text that is not well-formed XML, so an answer
                    // of any other kind fails here.
                    AddXml(table, XDocument.Parse(text).Root, rootPath);
                    url = null;
                }
            }
            return table;
        }

        #region JSON

        /// <summary>
        /// Adds the rows of a JSON answer and returns its next-page link, if any.
        /// </summary>
        private static string AddJson(DataTable table, object root, string rootPath)
        {
            string next = null;
            var top = root as IDictionary<string, object>;
            if (top != null)
            {
                var nested = top.ContainsKey("d") ? top["d"] as IDictionary<string, object> : null;
                // The next link is looked up first as @odata.nextLink, then odata.nextLink, then
                // d.__next; an answer whose top level is an array has no next link.
                next = GetString(top, "@odata.nextLink") ?? GetString(top, "odata.nextLink") ??
                    (nested != null ? GetString(nested, "__next") : null);
            }
            object rows = FindRows(root, rootPath);
            var list = rows as object[];
            // A single object found at the path becomes a one-row list. For example, a root path
            // that reaches {"a":1} gives one row with column a.
            if (list == null)
            {
                list = new[] { rows };
            }
            foreach (var item in list)
            {
                var values = new Dictionary<string, object>();
                var entity = item as IDictionary<string, object>;
                if (entity != null)
                {
                    Flatten(entity, null, values);
                }
                else
                {
                    // Numbers, strings and other non-object items go into a column named Value,
                    // and they skip ToValue, so a JSON int stays int here.
                    values["Value"] = item;
                }
                AddRow(table, values);
            }
            return next;
        }

        private static string GetString(IDictionary<string, object> map, string key)
        {
            object value;
            // Null comes back both for a missing key and for a value that is not a string.
            return map.TryGetValue(key, out value) ? value as string : null;
        }

        /// <summary>
        /// Without a path, an array at the top is itself the row list, and a scalar at the top
        /// becomes a single value.
        /// </summary>
        private static object FindRows(object root, string rootPath)
        {
            if (!string.IsNullOrEmpty(rootPath))
            {
                // Each name must be a key of the current object. For example, "data.items" reads
                // root["data"]["items"], and any missing step or non-object step gives an empty
                // list, so no rows are added.
                foreach (var name in rootPath.Split('.', '/'))
                {
                    var map = root as IDictionary<string, object>;
                    if (map == null || !map.TryGetValue(name, out root))
                    {
                        return new object[0];
                    }
                }
                return root;
            }
            var top = root as IDictionary<string, object>;
            if (top == null)
            {
                return root;
            }
            // OData: "value" (v4, v3 light) or d.results (v3 verbose); else the first list.
            object value;
            if (top.TryGetValue("d", out value) && value is IDictionary<string, object>)
            {
                top = (IDictionary<string, object>)value;
                // d.results is returned whatever its type; when d has no results, the search below
                // looks inside d instead of the top object.
                if (top.TryGetValue("results", out value)) return value;
            }
            if (top.TryGetValue("value", out value) && value is object[]) return value;
            var firstList = top.Values.FirstOrDefault(v => v is object[]);
            // When no list is found, the whole object becomes a single row.
            return firstList ?? top;
        }

        /// <summary>
        /// Nested objects give columns named parent.child; lists are kept as JSON text. OData
        /// annotations are dropped except the edit link, which goes into the _EditLink column.
        /// </summary>
        private static void Flatten(IDictionary<string, object> entity, string prefix, IDictionary<string, object> values)
        {
            foreach (var pair in entity)
            {
                var key = pair.Key;
                // Edit links are taken only at the top level, before the annotation filter below
                // would drop them.
                if (prefix == null && (key == "@odata.editLink" || key == "odata.editLink"))
                {
                    values[EditLinkColumn] = pair.Value;
                    continue;
                }
                if (prefix == null && key == "__metadata")
                {
                    var metadata = pair.Value as IDictionary<string, object>;
                    if (metadata != null && metadata.ContainsKey("uri")) values[EditLinkColumn] = metadata["uri"];
                    continue;
                }
                if (key.StartsWith("odata.") || key.Contains("@"))
                {
                    continue;
                }
                // For example, {"Id":1,"Address":{"City":"X"}} gives the columns Id and
                // Address.City.
                var name = prefix == null ? key : prefix + "." + key;
                var child = pair.Value as IDictionary<string, object>;
                if (child != null)
                {
                    Flatten(child, name, values);
                }
                else if (pair.Value is object[])
                {
                    // A list of objects becomes its JSON text in a single cell and is not split
                    // into rows.
                    values[name] = new JavaScriptSerializer().Serialize(pair.Value);
                }
                else
                {
                    values[name] = ToValue(pair.Value);
                }
            }
        }

        /// <summary>
        /// Numbers become Double; ISO dates become DateTime; other text stays text.
        /// </summary>
        private static object ToValue(object value)
        {
            // A Double from the serializer passes through unchanged at the end, so every JSON
            // number ends up as Double.
            if (value is int || value is long || value is decimal)
            {
                return Convert.ToDouble(value, CultureInfo.InvariantCulture);
            }
            var text = value as string;
            DateTime date;
            // The text must be yyyy-MM-dd on its own, or followed by a time with optional seconds,
            // fraction and a Z or ±hh:mm offset. Text without an offset is read as UTC, and text
            // with an offset is converted to UTC. Numeric text such as XML "42" is not matched and
            // stays a string.
            if (text != null && Regex.IsMatch(text, @"^\d{4}-\d\d-\d\d(T\d\d:\d\d(:\d\d(\.\d+)?)?(Z|[+-]\d\d:\d\d)?)?$") &&
                DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out date))
            {
                return date;
            }
            return value;
        }

        #endregion

        #region XML and HTML

        /// <summary>
        /// Rows are the child elements of the element at rootPath, or of the first element whose
        /// children repeat one name; attributes and simple child elements give the columns.
        /// </summary>
        private static void AddXml(DataTable table, XElement root, string rootPath)
        {
            if (!string.IsNullOrEmpty(rootPath))
            {
                foreach (var name in rootPath.Split('.', '/'))
                {
                    // The path follows direct children by local name, so namespaces are ignored; a
                    // missing step leaves root null and no rows are added.
                    root = root == null ? null : root.Elements().FirstOrDefault(e => e.Name.LocalName == name);
                }
            }
            else
            {
                // The search takes the first element in document order, the root included, that
                // has at least two children all sharing one name, as in
                // <list><item/><item/></list>. A container with a single child does not qualify,
                // and the fallback is the root itself.
                root = root.DescendantsAndSelf().FirstOrDefault(e => e.Elements().Count() > 1 &&
                    e.Elements().All(c => c.Name == e.Elements().First().Name)) ?? root;
            }
            if (root == null) return;
            foreach (var row in root.Elements())
            {
                var values = new Dictionary<string, object>();
                foreach (var attribute in row.Attributes().Where(a => !a.IsNamespaceDeclaration))
                {
                    values[attribute.Name.LocalName] = ToValue(attribute.Value);
                }
                // Child elements that have children of their own are dropped, and a simple child
                // overwrites an attribute with the same name.
                foreach (var child in row.Elements().Where(c => !c.HasElements))
                {
                    values[child.Name.LocalName] = ToValue(child.Value);
                }
                if (!row.HasElements && !row.HasAttributes)
                {
                    // A bare element such as <item>5</item> gives column item holding the text
                    // "5".
                    values[row.Name.LocalName] = ToValue(row.Value);
                }
                AddRow(table, values);
            }
        }

        /// <summary>
        /// Reads the first table of an HTML page; its first row gives the column names.
        /// </summary>
        private static void AddHtml(DataTable table, string html)
        {
            // Only the first table of the page is read.
            var tableMatch = Regex.Match(html, @"<table\b.*?</table>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            string[] names = null;
            foreach (Match rowMatch in Regex.Matches(tableMatch.Value, @"<tr\b.*?</tr>", RegexOptions.IgnoreCase | RegexOptions.Singleline))
            {
                var cells = Regex.Matches(rowMatch.Value, @"<t[dh]\b[^>]*>(.*?)</t[dh]>", RegexOptions.IgnoreCase | RegexOptions.Singleline)
                    .Cast<Match>().Select(m => WebUtility.HtmlDecode(Regex.Replace(m.Groups[1].Value, "<[^>]*>", string.Empty)).Trim()).ToArray();
                if (names == null)
                {
                    // The first row becomes the header whether its cells are th or td.
                    names = cells;
                    continue;
                }
                var values = new Dictionary<string, object>();
                for (int i = 0; i < cells.Length && i < names.Length; i++)
                {
                    double number;
                    // NumberStyles.Float allows no thousands separators, so "1.5e3" gives 1500 and
                    // "1,234" stays text. Cells beyond the header count are dropped, and a later
                    // cell under a duplicate header name overwrites the earlier one.
                    values[names[i]] = double.TryParse(cells[i], NumberStyles.Float, CultureInfo.InvariantCulture, out number) ? (object)number : cells[i];
                }
                AddRow(table, values);
            }
        }

        #endregion

        private static void AddRow(DataTable table, IDictionary<string, object> values)
        {
            foreach (var name in values.Keys.Where(name => !table.Columns.Contains(name)))
            {
                // New columns are typed object, so one column can hold Double in one row and text
                // in another; rows added before the column existed stay DBNull.
                table.Columns.Add(name, typeof(object));
            }
            var row = table.NewRow();
            foreach (var pair in values)
            {
                // A null value is stored as DBNull.Value, which is how a DataRow marks an empty
                // cell.
                row[pair.Key] = pair.Value ?? DBNull.Value;
            }
            table.Rows.Add(row);
        }
    }
}
