// Stand-in for the social network's client library (a sign-in service, not to be had here):
// a plain stand-in, not a rebuilt service. Only the members the client calls
// (frmFBAuthentication.xaml.vb): the constructor with an access token and Get(path).
using System.Collections.Generic;

namespace Facebook
{
    public class FacebookClient
    {
        public string AccessToken { get; private set; }

        public FacebookClient(string accessToken)
        {
            AccessToken = accessToken;
        }

        // No sign-in service answers here: an access token stands for the account of the same
        // e-mail address (as it comes in the redirect's fragment, escaped), which "/me" answers
        // with; an empty token holds no fields.
        public IDictionary<string, object> Get(string path)
        {
            var result = new Dictionary<string, object>();
            if (path == "/me" && !string.IsNullOrEmpty(AccessToken)) result["email"] = System.Uri.UnescapeDataString(AccessToken);
            return result;
        }
    }
}
