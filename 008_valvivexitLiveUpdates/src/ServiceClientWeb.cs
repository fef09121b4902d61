global using ServiceStack;
namespace ServiceStack.ServiceClient.Web { }
