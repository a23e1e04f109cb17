/*
 * Files a bug report on a Bugzilla server over HTTP. The generic base checks arguments and builds
 * the connection object, and the Bugzilla subclass drives one connection through a fixed series of
 * CGI form requests. PostBug logs in and searches every bug status of the product for the caller's
 * bugID. It then either enters a new bug and uploads an attachment, or loads the bug it found and
 * posts an update to it. Each step must pass both SendRequest and an IsSuccessfulSend check before
 * the next one starts, and the first failed step decides the SendResult returned. SetRequest
 * starts each new request, the Add* calls queue its fields, and SendRequest replaces response with
 * the new page.
 */
namespace PridaDex {
    using System.Collections.Generic;
    using System.Reflection;
    using System;

    /// <summary>
    /// Generic base for report senders, where T picks the connection class that CreateConnection
    /// builds. PostBug here only checks arguments and returns OK, so subclasses call it first for
    /// validation and then do the sending themselves.
    /// </summary>
    public abstract class HttpSendReport<T> where T : HttpConnectionBase {
        /// <summary>
        /// Opaque value handed to Customize on every connection this sender creates; it stays null
        /// when the parameterless constructor is used.
        /// </summary>
        private object connectionData = null;

        protected HttpSendReport() {}

        protected HttpSendReport(object connectionData) {
            this.connectionData = connectionData;
        }

        /// <summary>
        /// HttpConnection is matched by full type name and built with its three-argument
        /// constructor, so it receives exceptData. Any other T is built by reflection through a
        /// public (string, string) constructor, which gets only the two URLs and not exceptData, so
        /// T must declare such a constructor. Both paths end by passing connectionData to
        /// Customize.
        /// </summary>
        public virtual HttpConnectionBase CreateConnection(string baseUrl, string proxyUrl, ExceptionData exceptData) {
            HttpConnectionBase result;

            if(typeof(T).FullName == typeof(HttpConnection).FullName) {
                result = new HttpConnection(baseUrl, proxyUrl, exceptData);
            }
            else {
                ConstructorInfo constructor = typeof(T).GetConstructor(new Type[] {typeof(string), typeof(string)});
                result = (HttpConnectionBase)constructor.Invoke(new object[]{baseUrl, proxyUrl});
            }

            result.Customize(connectionData);

            return result;
        }

        /// <summary>
        /// Throws ArgumentNullException for the first null among the required strings, checked in
        /// parameter order. proxyUrl, attachedFile, customFields, response and exceptData are not
        /// checked, and empty strings pass. The OK returned only means the checks passed.
        /// </summary>
        public virtual SendResult PostBug(string version, string bugType, string bugText, string bugID, string baseUrl, string proxyUrl, string userName, string password, string projectName, string category, string assignTo, string attachedFile, Dictionary<string, string> customFields, ref HttpResponse response, ExceptionData exceptData) {
            if(version == null) {
                throw new ArgumentNullException("version");
            }
            if(bugType == null) {
                throw new ArgumentNullException("bugType");
            }
            if(bugText == null) {
                throw new ArgumentNullException("bugText");
            }
            if(bugID == null) {
                throw new ArgumentNullException("bugID");
            }
            if(baseUrl == null) {
                throw new ArgumentNullException("baseUrl");
            }
            if(userName == null) {
                throw new ArgumentNullException("userName");
            }
            if(password == null) {
                throw new ArgumentNullException("password");
            }
            if(projectName == null) {
                throw new ArgumentNullException("projectName");
            }
            if(category == null) {
                throw new ArgumentNullException("category");
            }
            if(assignTo == null) {
                throw new ArgumentNullException("assignTo");
            }
            return SendResult.OK;
        }
    }
    
    /// <summary>
    /// Bugzilla sender: each step is a form request to a Bugzilla CGI page, and all steps share one
    /// connection and the same response object.
    /// </summary>
    public class HttpBugzillaSendReport<T> : HttpSendReport<T> where T : HttpConnectionBase {
        public HttpBugzillaSendReport() : base() {}

        public HttpBugzillaSendReport(object connectionData) : base(connectionData) {}

        public override SendResult PostBug(string version, string bugType, string bugText, string bugID, string baseUrl, string proxyUrl, string userName, string password, string projectName, string category, string assignTo, string attachedFile, Dictionary<string, string> customFields, ref HttpResponse response, ExceptionData exceptData) {
            // A null customFields becomes an empty dictionary, so AddOptionalField and
            // AddCustomFields always receive one.
            if(customFields == null) {
                customFields = new Dictionary<string, string>();
            }

            // The validation call sits outside the try block, so its ArgumentNullException reaches
            // the caller instead of becoming UnknownError. Its return value is ignored.
            base.PostBug(version, bugType, bugText, bugID, baseUrl, proxyUrl, userName, password, projectName, category, assignTo, attachedFile, customFields, ref response, exceptData);

            SendResult result;
            // CreateConnection also runs outside the try, so a failure to build the connection
            // propagates as an exception. The using block disposes the connection after the final
            // OpenResponseHtmlPage call.
            using(HttpConnectionBase cn = CreateConnection(baseUrl, proxyUrl, exceptData)) {
                try {
                    //login
                    cn.SetSendState(SendState.Login, 0);
                    // The login request posts the product together with the credentials. If the
                    // send or the page check fails, the run ends with InvalidLogin.
                    cn.SetRequest("enter_bug.cgi", RequestMethod.Post);
                    cn.AddField("project", projectName);
                    cn.AddField("Bugzilla_login", userName);
                    cn.AddField("Bugzilla_password", password);
                    if(
                        cn.SendRequest(ref response, false) &&
                        cn.IsSuccessfulSend("enter_bug.cgi", "relogin.cgi", "")
                    ) {
                        // The search is a GET to buglist.cgi, ordered by relevance. A failed send
                        // or page check gives InvalidSearch.
                        cn.SetSendState(SendState.Searching, 0);
                        cn.SetRequest("buglist.cgi", RequestMethod.Get);
                        cn.AddField("query_format", "specific");
                        cn.AddField("order", "relevance desc");
                        // __all__ widens the search to every bug status, so a closed bug carrying
                        // the same ID is still found and leads to BugClosed rather than a second
                        // entry.
                        cn.AddField("bug_status", "__all__");
                        cn.AddField("product", projectName);
                        // The caller's bugID is the search text; this is how a report already
                        // filed is found again.
                        cn.AddSearchText("content", "", "", bugID);
                        if(
                            cn.SendRequest(ref response, false) &&
                            cn.IsSuccessfulSend("buglist.cgi", "href=\"query.cgi?", "")
                        ) {
                            // This check runs on the search results already received, without a
                            // new request. When it passes, a new bug is entered; otherwise the
                            // else branch reads a show_bug.cgi?id= link from these same results
                            // and updates that bug.
                            if(cn.IsSuccessfulSend("", "", "show_bug.cgi?id=")) {
                                //Select project
                                cn.SetSendState(SendState.SelectProject, 0);
                                // Loads the product's entry form; it must contain the post_bug.cgi
                                // form action, otherwise the result is InvalidSelection.
                                cn.SetRequest("enter_bug.cgi", RequestMethod.Get);
                                cn.AddField("product", projectName);
                                if(
                                    cn.SendRequest(ref response, false) &&
                                    cn.IsSuccessfulSend("enter_bug.cgi", "action=\"post_bug.cgi\"", "")
                                ) {
                                    //Insert bug
                                    cn.SetRequest("post_bug.cgi", RequestMethod.Post);
                                    cn.AddFieldValue("product");
                                    // The version is sent as given only when the form lists an
                                    // option with exactly that value; for example "2.1" needs
                                    // <option value="2.1">. Any other version falls back to the
                                    // list's default, so the server receives a value it offers.
                                    if(response.Html.IndexOf("<option value=\"" + version + "\">") != -1) {
                                        cn.AddField("version", version);
                                    }
                                    else {
                                        cn.AddFieldByDefaultList("version");
                                    }
                                    cn.AddFieldByDefaultList("component");
                                    // When the component list yields an empty value, the first
                                    // entry of the page's script array is used. GetTagValue reads
                                    // from after components[0] = " up to the next quote, starting
                                    // its search at pos 0.
                                    if(cn.Fields["component"] == "") {
                                        int pos = 0;
                                        cn.Fields["component"] = WebTools.GetTagValue(response.Html, "components[0] = \"", new string[] {"\""}, ref pos);
                                    }
                                    cn.AddFieldByDefaultList("rep_platform");
                                    cn.AddFieldByDefaultList("op_sys");
                                    cn.AddFieldByDefaultList("priority");
                                    cn.AddFieldByDefaultList("bug_severity");
                                    cn.AddFieldByDefaultList("target_milestone");
                                    cn.AddFieldValue("bug_status");
                                    // An empty assignTo assigns the bug to the login user; a null
                                    // cannot reach here because the base check rejects it.
                                    if(assignTo != "") {
                                        cn.AddField("assigned_to", assignTo);
                                    }
                                    else {
                                        cn.AddField("assigned_to", userName);
                                    }
                                    cn.AddFieldValue("qa_contact");
                                    cn.AddFieldValue("cc"); 
                                    cn.AddFieldValue("estimated_time");
                                    cn.AddFieldValue("deadline");
                                    cn.AddFieldValue("bug_file_loc");
                                    // The summary is built from version, bugType and the caller's
                                    // bugID.
                                    cn.AddBugSummary("short_desc", version, bugType, bugID);
                                    // The comment text is bugText passed through AddOptionalField
                                    // together with customFields and the key EL_ReproduceText.
                                    cn.AddField("comment", cn.AddOptionalField(customFields, bugText, "EL_ReproduceText"));
                                    cn.AddFieldValue("keywords");
                                    cn.AddFieldValue("dependson");
                                    cn.AddFieldValue("blocked");
                                    cn.AddField("form_name", "enter_bug");
                                    cn.AddFieldByDefaultList("bug_status");
                                    // Caller-supplied custom fields are added last, after every
                                    // form field above.
                                    cn.AddCustomFields(customFields);
                                    if(
                                        cn.SendRequest(ref response, false) &&
                                        cn.IsSuccessfulSend("post_bug.cgi", "show_bug.cgi?id=", "")
                                    ) {
                                        //Insert attachment
                                        cn.SetRequest("attachment.cgi", RequestMethod.BinaryPost);
                                        // bugID is overwritten with the id read from the
                                        // post_bug.cgi reply. Because it is a value parameter, the
                                        // caller's string stays unchanged.
                                        WebTools.GetFieldValue(response.Html, "id", out bugID);
                                        cn.AddField("bugid", bugID);
                                        cn.AddField("action", "insert");
                                        cn.AddField("description", "FILE");
                                        cn.AddField("contenttypemethod", "list");
                                        cn.AddField("contenttypeselection", "application/octet-stream");
                                        cn.AddField("contenttypeentry", "");
                                        cn.AddField("flag_type-1", "X");
                                        cn.AddField("flag_type-2", "X");
                                        cn.AddField("flag_type-3", "X");
                                        cn.AddField("flag_type-4", "X");
                                        cn.AddField("comment", "");
                                        // With an empty attachedFile no file is queued, but the
                                        // attachment request is still sent and checked.
                                        if(attachedFile != "") {
                                            cn.Files.Add("data", attachedFile);
                                        }
                                        // The true argument is updateStatus, so the upload shows its
                                        // progress; the BinaryPost set above is what sends the file.
                                        if(
                                            cn.SendRequest(ref response, true) &&
                                            cn.IsSuccessfulSend("attachment.cgi", "attachment.cgi", "")
                                        ) {
                                            result = SendResult.OK;
                                        }
                                        else {
                                            // The bug already exists on the server at this point;
                                            // only the upload step failed, yet the result is the
                                            // same InvalidInsert as a failed post.
                                            result = SendResult.InvalidInsert;
                                        }
                                    }
                                    else {
                                        result = SendResult.InvalidInsert;
                                    }
                                }
                                else {
                                    result = SendResult.InvalidSelection;
                                }
                            }
                            else {
                                //Modify bug
                                cn.SetSendState(SendState.Modifying, 0);
                                string bugText1 = WebTools.ParserHtml(response.Html, "<td style=\"white-space: nowrap\">", 5);
                                // foundBugID is read from the search results still in
                                // response.Html, before the show_bug.cgi request replaces that
                                // page.
                                string foundBugID = WebTools.ParserHtml(response.Html, "show_bug.cgi?id=", 1);
                                cn.SetRequest("show_bug.cgi", RequestMethod.Get);
                                cn.AddField("id", foundBugID);
                                // Any one of three markers counts as the bug's edit form having
                                // loaded; with none of them the result is InvalidModify.
                                if(
                                    cn.SendRequest(ref response, false) &&
                                    (
                                        cn.IsSuccessfulSend("show_bug.cgi", "name=\"form_name\"", "") ||
                                        cn.IsSuccessfulSend("show_bug.cgi", "type=\"hidden\" id=\"component\"", "") ||
                                        cn.IsSuccessfulSend("show_bug.cgi", "select id=\"component\" name=\"component\"", "")
                                    )
                                ) {
                                    // The update target is set here, but the request is sent only
                                    // after the count and closed checks below.
                                    cn.SetRequest("process_bug.cgi", RequestMethod.Post);
                                    // When GetBugCountField returns false, nothing is posted and
                                    // OK is returned.
                                    if(cn.GetBugCountField("short_desc")) {
                                        // The page is lowercased so either marker matches
                                        // regardless of case. A bug offering reopen or reopened is
                                        // left untouched and BugClosed is returned.
                                        bool bugClosed = (
                                            response.Html.ToLower().IndexOf("value=\"reopen\"") != -1 ||
                                            response.Html.ToLower().IndexOf("value=\"reopened\"") != -1
                                        );
                                        if(bugClosed) {
                                            result = SendResult.BugClosed;
                                        }
                                        else {
                                            // Fields are mostly copied from the bug form that was
                                            // just loaded. The ContainsKey fallbacks cover a
                                            // control that AddFieldByDefaultList did not add,
                                            // taking the plain field value instead. bug_file_loc
                                            // gets an empty entry when the copy call added none.
                                            cn.AddFieldValue("delta_ts");
                                            cn.AddFieldValue("longdesclength");
                                            cn.AddFieldValue("id");
                                            cn.AddFieldValue("alias");
                                            cn.AddFieldValue("bug_file_loc");
                                            if(!cn.Fields.ContainsKey("bug_file_loc")) {
                                                cn.Fields.Add("bug_file_loc", "");
                                            }
                                            cn.AddFieldByDefaultList("product");
                                            cn.AddFieldByDefaultList("component");
                                            if(!cn.Fields.ContainsKey("component")) {
                                                cn.AddFieldValue("component");
                                            }
                                            cn.AddFieldByDefaultList("rep_platform");
                                            cn.AddFieldByDefaultList("op_sys");
                                            // Same version rule as for a new bug, with one more
                                            // fallback to the form's plain version field when the
                                            // default-list call added nothing.
                                            if(response.Html.IndexOf("<option value=\"" + version + "\">") != -1) {
                                                cn.AddField("version", version);
                                            }
                                            else {
                                                cn.AddFieldByDefaultList("version");
                                                if(!cn.Fields.ContainsKey("version")) {
                                                    cn.AddFieldValue("version");
                                                }
                                            }
                                            cn.AddFieldByDefaultList("priority");
                                            cn.AddFieldByDefaultList("bug_severity");
                                            cn.AddFieldByDefaultList("target_milestone");
                                            if(!cn.Fields.ContainsKey("target_milestone")) {
                                                cn.AddFieldValue("target_milestone");
                                            }
                                            cn.AddFieldValue("newcc");
                                            cn.AddFieldValue("cc");
                                            cn.AddFieldValue("qa_contact");
                                            cn.AddFieldValue("bug_file_loc");
                                            cn.AddFieldValue("status_whiteboard");
                                            cn.AddFieldValue("keywords");
                                            cn.AddField("flag_type-6", "X");
                                            cn.AddFieldValue("requestee_type-6");
                                            cn.AddFieldValue("dependson");
                                            cn.AddFieldValue("blocked");
                                            cn.AddFieldByTextArea("comment");
                                            cn.AddField("knob", "none");
                                            cn.AddFieldByDefaultList("resolution");
                                            cn.AddFieldValue("dup_id");
                                            cn.AddFieldValue("assigned_to");
                                            cn.AddFieldValue("form_name");
                                            cn.AddCustomFields(customFields);
                            
                                            // Here true is again the updateStatus argument, as in
                                            // the attachment upload.
                                            if(
                                                cn.SendRequest(ref response, true) &&
                                                cn.IsSuccessfulSend("process_bug.cgi", "show_bug.cgi?id=", "")
                                            ) {
                                                result = SendResult.OK;
                                            }
                                            else {
                                                result = SendResult.InvalidModify;
                                            }
                                        }
                                    }
                                    else {
                                        result = SendResult.OK;
                                    }
                                }
                                else {
                                    result = SendResult.InvalidModify;
                                }
                            }
                        }
                        else {
                            result = SendResult.InvalidSearch;
                        }
                    }
                    else {
                        result = SendResult.InvalidLogin;
                    }
                }
                catch {
                    // Any exception thrown inside the exchange, from a request or from reading a
                    // page, becomes UnknownError.
                    result = SendResult.UnknownError;
                }

                // Every non-OK result, including BugClosed and UnknownError, opens the last
                // response page while the connection is still alive.
                if(result != SendResult.OK) {
                    cn.OpenResponseHtmlPage();
                }
            }
            return result;
        }        
    }
}
