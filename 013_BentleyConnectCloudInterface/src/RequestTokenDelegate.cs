using System.IdentityModel.Tokens;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Delegate for a method that retrieves a SecurityToken object for the specified RelyingParty
    /// </summary>
    /// <param name="relyingParty"></param>
    /// <returns></returns>
    public delegate SecurityToken RequestTokenDelegate(string relyingParty); 
    }
