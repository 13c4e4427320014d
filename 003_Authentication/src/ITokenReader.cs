/*
 * COM-visible lookup that resolves a token to its user id, database and server, and returns system
 * credentials.
 */
using System;
using System.Runtime.InteropServices;


[ComVisible(true)]
[Guid("5F53996C-42C0-4058-AC70-4DE6137E49D3")]
public interface ITokenReader
{
    string GetUserId(string token);
    string GetDatabase(string token);
    string GetServer(string token);
    bool GetSystemCredentials(ref string SystemUid, ref string SystemPassword);
}
