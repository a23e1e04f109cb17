using System;

namespace PridaDex {
/// <summary>
/// Serializable lets proxy settings be saved and loaded with the rest of the configuration.
/// </summary>
[Serializable()]
public struct ProxyRecord
{
    /// <summary>
    /// proxy server name
    /// </summary>

    public string Server;
    /// <summary>
    /// proxy port value
    /// </summary>

    public int Port;
    /// <summary>
    /// proxy user login
    /// </summary>

    public string UserName;
    /// <summary>
    /// proxy password
    /// </summary>

    public string Password;
	/// <summary>
/// Verify elements inside structure
/// </summary>
/// <param name="error">error message when the result is false</param>
/// <returns></returns>
public bool IsValid(out string error)
{
    error = null;

    // A server of only spaces counts as missing.
    if (Server == null || Server.Trim().Length == 0)
    {
        error = "Invalid proxy server";
        return false;
    }
    else if (Port < 0)
    {
        error = "Invalid proxy port";
        return false;
    }
    else
        return true;
}

/// <summary>
/// Get proxy information referring proxy stucture.
/// </summary>
public System.Net.WebProxy GetWebProxy()
{
    // Only a null server returns no proxy; an empty server is not checked here and still builds
    // one.
    if (Server == null)
        return null;

    System.Net.WebProxy proxy = new System.Net.WebProxy(Server, Port);

    // Credentials are set only when both user name and password are given.
    if (UserName != null && Password != null)
        proxy.Credentials = new System.Net.NetworkCredential(UserName, Password);

    return proxy;
}}
}
