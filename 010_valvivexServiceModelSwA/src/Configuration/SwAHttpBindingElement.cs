/*
 * Maps WCF configuration onto SwAHttpBinding and back, carrying one extra setting, the
 * authentication scheme. InitializeFrom copies the scheme from an existing binding into the
 * configuration element. OnApplyConfiguration checks the binding's exact type and then copies the
 * configured scheme onto it. The value is kept in the base property bag under the key
 * "authenticationScheme", which the Properties override registers with a default of None.
 */
using valvivex.ServiceModel.SwA;
using System;
using System.Globalization;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Configuration;

namespace valvivex.ServiceModel.SwA.Configuration
{
    public class SwAHttpBindingElement : StandardBindingElement
    {
        // In C# the base class constructor is called first.   
        public SwAHttpBindingElement(string configurationName)
            : base(configurationName)
        { }

        public SwAHttpBindingElement()
            : this(null)
        { }

        // Create a binding using the information in the config.
        protected override Type BindingElementType
        {
            // WCF uses this type to create the binding that the configuration is applied to.
            get { return typeof(SwAHttpBinding); }
        }

        [System.Configuration.ConfigurationProperty("authenticationScheme", DefaultValue = AuthenticationSchemes.None)]
        public AuthenticationSchemes AuthenticationScheme
        {
            get
            {
                return (AuthenticationSchemes)base["authenticationScheme"];
            }
            set
            {
                base["authenticationScheme"] = value;
            }
        }

        protected override System.Configuration.ConfigurationPropertyCollection Properties
        {
            get
            {
                var result = base.Properties;
                // Registers the scheme in the inherited collection with None as its default, so
                // the string-keyed indexer used by AuthenticationScheme can store and read it.
                result.Add(
                    new System.Configuration.ConfigurationProperty("authenticationScheme",
                    typeof(AuthenticationSchemes),
                    AuthenticationSchemes.None));
                return result;
            }
        }

        protected override void InitializeFrom(System.ServiceModel.Channels.Binding binding)
        {
            base.InitializeFrom(binding);
            // The cast throws InvalidCastException if the binding is not an SwAHttpBinding.
            var httpBinding = (SwAHttpBinding)binding;
            AuthenticationScheme = httpBinding.AuthenticationScheme;
        }

        protected override void OnApplyConfiguration(System.ServiceModel.Channels.Binding binding)
        {
            if (binding == null)
            {
                throw new ArgumentNullException("binding");
            }

            // The types must match exactly, so a subclass of SwAHttpBinding is rejected as well.
            if (binding.GetType() != typeof(SwAHttpBinding))
            {
                throw new ArgumentException(
                    String.Format(
                        CultureInfo.CurrentCulture,
                        "Invalid type for binding. Expected type: {0}. Type passed in: {1}.",
                        typeof(SwAHttpBinding).AssemblyQualifiedName,
                        binding.GetType().AssemblyQualifiedName));
            }

            var httpBinding = (SwAHttpBinding)binding;
            httpBinding.AuthenticationScheme = AuthenticationScheme;
        }
    }
}
