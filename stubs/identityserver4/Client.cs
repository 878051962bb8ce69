// Replaces IdentityServer4.Models.Client and IdentityServer4.Models.Secret (package IdentityServer4,
// ASP.NET Core only, does not load on net48). Only the members that 011 Security sets or reads.
using System.Collections.Generic;

namespace IdentityServer4.Models
{
    public class Client
    {
        public string ClientId { get; set; }
        public ICollection<string> AllowedGrantTypes { get; set; } = new List<string>();
        public ICollection<Secret> ClientSecrets { get; set; } = new List<Secret>();
        public ICollection<string> AllowedScopes { get; set; } = new List<string>();
    }

    public class Secret
    {
        public Secret(string value)
        {
            Value = value;
        }

        public string Value { get; set; }
    }
}
