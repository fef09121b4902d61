/*
 * Registers SwAHttpBinding with WCF configuration as a standard binding whose settings are read
 * through SwAHttpBindingElement.
 */
using valvivex.ServiceModel.SwA;
using System.ServiceModel;
using System.ServiceModel.Configuration;

namespace valvivex.ServiceModel.SwA.Configuration
{
    public class SwAHttpBindingCollectionElement : StandardBindingCollectionElement<SwAHttpBinding, SwAHttpBindingElement>
    { }
}
