// Stand-in for WSE 3.0's policy classes (see WebServicesClientProtocol.cs): a policy is a list of
// assertions, each making the filters that the client protocol runs on its requests and responses.
using System.Collections.ObjectModel;

namespace Microsoft.Web.Services3.Design
{
    public class FilterCreationContext
    {
    }

    public abstract class PolicyAssertion
    {
        public abstract SoapFilter CreateClientInputFilter(FilterCreationContext context);

        public abstract SoapFilter CreateClientOutputFilter(FilterCreationContext context);

        public abstract SoapFilter CreateServiceInputFilter(FilterCreationContext context);

        public abstract SoapFilter CreateServiceOutputFilter(FilterCreationContext context);
    }

    // An assertion whose filters write or read a wsse:Security header; the actors name the header's
    // target role (empty: the ultimate receiver).
    public abstract class SecurityPolicyAssertion : PolicyAssertion
    {
        public string ServiceActor { get; } = "";

        public string ClientActor { get; } = "";
    }

    public class Policy
    {
        private readonly Collection<PolicyAssertion> assertions = new Collection<PolicyAssertion>();

        public Policy()
        {
        }

        public Policy(PolicyAssertion[] assertions)
        {
            foreach (PolicyAssertion assertion in assertions)
            {
                this.assertions.Add(assertion);
            }
        }

        public Collection<PolicyAssertion> Assertions
        {
            get { return assertions; }
        }
    }
}
