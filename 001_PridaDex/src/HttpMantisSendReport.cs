using System;
using System.Collections.Generic;

namespace PridaDex {
	/// <summary>
	/// This class implements a bug sender for Mantis Issue Tracker.
/// </summary>
/// <typeparam name="T">http connection type</typeparam>
public class HttpMantisSendReport<T> : HttpSendReport<T> where T : HttpConnectionBase
{
		#region Constructors
/// <summary>
/// Main constructor.
/// </summary>
public HttpMantisSendReport()
{
}

/// <summary>
/// Secondary constructor.
/// </summary>
/// <param name="connectionData">http proxy settings</param>
public HttpMantisSendReport(Object connectionData) : 
    base(connectionData)
{
}

#endregion Constructors

		/// <summary>
/// Post bug report to Mantis.
/// </summary>
/// <returns>
/// If the method succeeds, the return value is SendResult.OK; 
/// otherwise it is a negative value indicating a generic error or 
/// the reason for the failure.
/// </returns>
/// <param name="version">application version</param>
/// <param name="bugType">bug type</param>
/// <param name="bugText">bug text</param>
/// <param name="bugID">bug ID only for updating report</param>
/// <param name="baseUrl">URL to the project top directory of the hosting app</param>
/// <param name="proxyUrl">the host to use as proxy</param>
/// <param name="userName">accessor user to Mantis project</param>
/// <param name="password">accessor user password</param>
/// <param name="projectName">project name under which will logged bugs</param>
/// <param name="category">Mantis category</param>
/// <param name="assignTo">Mantis user to whom the report is assigned</param>
/// <param name="attachedFile">files to add as attachments</param>
/// <param name="customFields">a list of custom fields</param>
/// <param name="response">http response for the get command handling</param>
/// <param name="exceptData">exception data only available for opened report configurations</param>
public override
	SendResult PostBug(
			string version,
			string bugType,
			string bugText,
			string bugID,
			string baseUrl,
			string proxyUrl,
			string userName,
			string password,
			string projectName,
			string category,
			string assignTo,
			string attachedFile,
			Dictionary<string, string> customFields,
			ref HttpResponse response,
			ExceptionData exceptData
		)
	{
		// A null dictionary is replaced so the ContainsKey lookups and AddCustomFields below never
		// see null.
		if(customFields == null) customFields = new Dictionary<string, string>();

		base.PostBug(version, bugType, bugText, bugID, baseUrl, proxyUrl, userName, password,
		projectName, category, assignTo, attachedFile, customFields, ref response, exceptData);

		bool result;
		string bugState = null;
		SendResult sendResult;

		// The connection is disposed on every path, including after the catch sets UnknownError.
		using(HttpConnectionBase http = CreateConnection(baseUrl, proxyUrl, exceptData))
		{
			try{
				// LOGIN
				http.SetSendState(SendState.Login);
				http.SetRequest("login.php", RequestMethod.Post);
				// The "return" field makes the login answer with the project selection page, whose
				// project_id list proves the login worked.
				http.AddField("return", "login_select_proj_page.php");	// shortcut diret to on project selection page
				http.AddField("username", userName);
				http.AddField("password", password);

				result = http.SendRequest(ref response);
				if(result && http.IsSuccessfulSend("login_select_proj_page.php", "name=\"project_id\"", ""))
				{
					// SELECT PROJECT
					http.SetSendState(SendState.SelectProject);
					http.SetRequest("set_project.php", RequestMethod.Post);
					// The project is chosen by its visible title in the project_id list, so
					// projectName must match the option text exactly.
					http.AddFieldByListTitle("project_id", projectName);

					result = http.SendRequest(ref response);
					// The project name may follow either ">" or a space before "</option>", so
					// both forms count as a successful selection.
					if(result &&
						(http.IsSuccessfulSend("my_view_page.php", ">" + projectName + "</option>", "") ||
						http.IsSuccessfulSend("my_view_page.php", " " + projectName + "</option>", ""))
					)
					{
						// SEARCH (before posting)
						http.SetSendState(SendState.Searching);
						http.SetRequest("view_all_set.php?f=3", RequestMethod.Post);
						http.AddField("type", "1");
						http.AddField("page_number", "1");
						http.AddField("view_type", "simple");
						// The search text is built from version, bugType and bugID, so an existing
						// issue is found only when the same values were used to file it.
						http.AddSearchText("search", version, bugType, bugID);

						result = http.SendRequest(ref response);
						// Either marker proves the bug list page came back; a missing marker means
						// the search itself failed, not that no issue matched.
						if(result &&
							(http.IsSuccessfulSend("view_all_bug_page.php", "name=\"reset_query_button\"", "") ||
							http.IsSuccessfulSend("view_all_bug_page.php", "name=\"source_query_id\"", ""))
						)
						{
							// special case for Mantis 1.0.x and Mantis 1.1.x
							if(
									http.IsSuccessfulSend("", "", "bug_update_page.php?bug_id=") &&
									http.IsSuccessfulSend("", "", "bug_update_advanced_page.php?bug_id=") &&
									// mantis 1.2.x requires a work around
									CheckModifyByUpdaterCondition(response.Html)
							)
							{
								// mantis 1.2.x check
								http.SetRequest("bug_report_advanced_page.php", RequestMethod.Get);

								// The report page is fetched first so its hidden token and default
								// list values can be copied into the post.
								result = http.SendRequest(ref response);
								if(result && http.IsSuccessfulSend("bug_report_advanced_page.php", "name=\"file\" type=\"file\"", ""))
								{
									// POST (special case for Mantis 1.0.x and Mantis 1.1.x)
									http.SetRequest("bug_report.php", RequestMethod.BinaryPost);
									// Hidden values such as the report token are read from the
									// page just fetched; sending them from an older page would be
									// rejected.
									http.AddFieldValue("bug_report_token");
									http.AddFieldValue("m_id");
									// special hidden fields for Mantis 1.1.x
									http.AddFieldValue("project_id");
									http.AddFieldByListTitle("handler_id", assignTo);
									http.AddFieldByListTitle("category", category);
									// Reproducibility and view state are sent as fixed numeric
									// codes, not taken from the page.
									http.AddField("reproducibility", "10");
									http.AddFieldByDefaultList("severity");
									http.AddFieldByDefaultList("priority");
									// special hidden fields for Mantis 1.2.x
									http.AddFieldValue("platform");
									if(customFields.ContainsKey("EL_OSType")) http.AddField("os", customFields["EL_OSType"]);
									if(customFields.ContainsKey("EL_OSBuild")) http.AddField("os_build", customFields["EL_OSBuild"]);
									http.AddField("build", version);
									http.AddBugSummary("summary", version, bugType, bugID);
									http.AddField("description", bugText);
									if(customFields.ContainsKey("EL_ReproduceText")) http.AddField("steps_to_reproduce", customFields["EL_ReproduceText"]);
									http.AddField("additional_info", "");
									http.AddField("view_state", "10");
									http.AddFieldValue("report_stay");
									// custom fields
									http.AddCustomFields(customFields);
									// attachment handling
									if(attachedFile != null) http.Files.Add("file", attachedFile);

									// The second argument is updateStatus, so the send shows its
									// progress; the BinaryPost set above is what carries the file.
									result = http.SendRequest(ref response, true);
									// Success is judged by a link to the new issue's view page in
									// the reply.
									if(result && http.IsSuccessfulSend("bug_report.php", "href=\"view.php?id=", ""))
										sendResult = SendResult.OK;
									else
										sendResult = SendResult.InvalidInsert;
								}
								else
									sendResult = SendResult.InvalidInsert;
							}
							else
							{
								// MODIFY (special case for Mantis 1.0.x and Mantis 1.1.x)
								http.SetSendState(SendState.Modifying);

								//<td class="center"><u><a title="open">0000558</a>
								string modifyString = "<td class=\"center\"><u><a title=\"open\">";
								// Only the first matching row of the search result is used, so the
								// issue updated is the first one listed.
								string substring = WebTools.ParserHtml(response.Html, modifyString, 1);
								//<a href="bug_update_page.php?bug_id=0000975"><img border="0" src="images/update.gif" alt="?" /></a>
								// The id is read up to the next space, quote, bracket or
								// ampersand, for example "0000975" from
								// "bug_update_page.php?bug_id=0000975".
								string foundBugID = WebTools.ParserHtml(response.Html, "bug_update_page.php?bug_id=", 1);
								// Special case Mantis 1.2.x
								if(foundBugID == "") foundBugID = WebTools.ParserHtml(response.Html, "bug_update_advanced_page.php?bug_id=", 1);
								// By default we't assume that the link corresponds with the last bug number
								http.SetRequest("bug_update_page.php", RequestMethod.Get);
								// An empty id still sends the request; failure then shows up as a
								// missing severity field in the reply.
								http.AddField("bug_id", foundBugID);
								
								result = http.SendRequest(ref response);
								if(result && (http.IsSuccessfulSend("bug_update_page.php", "name=\"severity\"", "") ||
									http.IsSuccessfulSend("bug_update_advanced_page.php", "name=\"severity\"", "")))
								{
									// POST (special case for Mantis 1.0.x and Mantis 1.1.x)
									http.SetRequest("bug_update.php", RequestMethod.Post);

									// Summary MUST be equal! The "context", that is version number can be different,
									// but the result should be the same.
									bool sameSummary = http.GetBugCountField("summary");
									// When the summary check is false nothing is posted and the
									// result is still OK, so an existing issue is left unchanged.
									if(sameSummary)
									{
										WebTools.GetListDefault(response.Html, "status", out bugState);
										// Status codes 80 and 90 are taken as closed; such an
										// issue is reported as BugClosed and never reopened.
										bool closed = bugState == "80" || bugState == "90";
										if(closed)
										{
											sendResult = SendResult.BugClosed;
										}
										else
										{
											http.AddFieldValue("bug_update_token");
											// page fields
											http.AddField("bug_id", foundBugID);
											http.AddFieldValue("update_mode");
											// Every list, text area and hidden field is copied
											// back from the update page so the post keeps the
											// issue's current values; only build and custom fields
											// change.
											http.AddFieldByDefaultList("category");
											http.AddFieldByDefaultList("severity");
											http.AddFieldByDefaultList("reproducibility");
											http.AddFieldByDefaultList("reporter_id");
											http.AddFieldByDefaultList("view_state");
											http.AddFieldByDefaultList("handler_id");
											http.AddFieldByDefaultList("priority");
											http.AddFieldByDefaultList("resolution");
											http.AddFieldByTextArea("description");
											http.AddFieldByTextArea("additional_information");
											http.AddFieldByTextArea("bugnote_text");
											http.AddField("build", version);
											// custom fields
											http.AddCustomFields(customFields);
											result = http.SendRequest(ref response, true);
											// The view.php test is outside the "result &&" group,
											// so it is checked even when the send itself returned
											// false.
											if(result && http.IsSuccessfulSend("bug_update.php", "href=\"view.php?id=", "") ||
												http.IsSuccessfulSend("view.php", "href=\"view.php?id=", "") // mantis 1.2.x
											)
												sendResult = SendResult.OK;
											else
												sendResult = SendResult.InvalidModify;
										}
									}
									else
										sendResult = SendResult.OK;
								}
								else
									sendResult = SendResult.InvalidModify;
							}
						}
						else
							sendResult = SendResult.InvalidSearch;
					}
					else
						sendResult = SendResult.InvalidSelection;
				}
				else
					sendResult = SendResult.InvalidLogin;
					

			}catch{
				// Any exception anywhere in the sequence becomes UnknownError; the step that
				// failed is not kept.
				sendResult = SendResult.UnknownError;
			}

			// On failure the last reply page is opened so the user can see what the tracker
			// answered.
			if(sendResult != SendResult.OK)
				http.OpenResponseHtmlPage();
		}

		return sendResult;
	}

		/// <summary>
/// Work around for Mantis 1.2.x different behaviour.
/// </summary>
/// <param name="html"></param>
/// <returns></returns>
private bool CheckModifyByUpdaterCondition(string html)
{
    int startIndex;
    int endIndex;

    // Links inside the recently visited box are skipped, since they point to issues viewed earlier
    // and not to search results.
    startIndex = html.IndexOf("<small>Recently Visited");

    // With no such box the search starts at 0 and covers the whole page.
    endIndex = 0;
    if (startIndex != -1)
        endIndex = html.IndexOf("</small>", startIndex);

    // True only when no view link follows the box, that is when the search found no issue.
    return html.IndexOf("view.php?id=", endIndex) == -1;
}}
}
