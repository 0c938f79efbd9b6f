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

        // No sign-in service answers here: the result holds no fields, so the client's
        // ContainsKey("email") check finds no e-mail.
        public IDictionary<string, object> Get(string path)
        {
            return new Dictionary<string, object>();
        }
    }
}
