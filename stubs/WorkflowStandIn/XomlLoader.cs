// Stands in for the WF3 markup loader: builds the activity tree of a .xoml definition. An element names an
// activity type (the workflow namespace, or "clr-namespace:NS;Assembly=A" / a type provider assembly),
// x:Name sets Name, other attributes set properties through their type converters, child elements are
// child activities. What cannot be resolved is reported as WorkflowValidationFailedException.
using System.ComponentModel;
using System.Reflection;
using System.Workflow.ComponentModel;
using System.Workflow.ComponentModel.Compiler;
using System.Xml.Linq;

namespace System.Workflow.Runtime
{
    internal static class XomlLoader
    {
        private const string WorkflowNs = "http://schemas.microsoft.com/winfx/2006/xaml/workflow";
        private const string XamlNs = "http://schemas.microsoft.com/winfx/2006/xaml";

        public static Activity Load(XElement definition, TypeProvider typeProvider)
        {
            ValidationErrorCollection errors = new ValidationErrorCollection();
            Activity root = Build(definition, typeProvider, errors);
            if (errors.Count > 0) throw new WorkflowValidationFailedException("The workflow definition is not valid.", errors);
            return root;
        }

        private static Activity Build(XElement element, TypeProvider typeProvider, ValidationErrorCollection errors)
        {
            Type type = ResolveType(element.Name, typeProvider);
            if (type == null || !typeof(Activity).IsAssignableFrom(type))
            {
                errors.Add(new ValidationError("Activity type " + element.Name + " could not be resolved."));
                return null;
            }
            Activity activity = (Activity)Activator.CreateInstance(type);
            foreach (XAttribute a in element.Attributes())
            {
                if (a.IsNamespaceDeclaration) continue;
                if (a.Name.NamespaceName == XamlNs)
                {
                    if (a.Name.LocalName == "Name") activity.Name = a.Value;
                    else errors.Add(new ValidationError("x:" + a.Name.LocalName + " is not supported."));
                    continue;
                }
                PropertyInfo p = type.GetProperty(a.Name.LocalName, BindingFlags.Public | BindingFlags.Instance);
                if (p == null || !p.CanWrite)
                {
                    errors.Add(new ValidationError(type.Name + " has no property " + a.Name.LocalName + "."));
                    continue;
                }
                try { p.SetValue(activity, TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(a.Value), null); }
                catch (Exception ex) { errors.Add(new ValidationError(type.Name + "." + p.Name + ": " + ex.Message)); }
            }
            foreach (XElement child in element.Elements())
            {
                CompositeActivity composite = activity as CompositeActivity;
                if (composite == null)
                {
                    errors.Add(new ValidationError(type.Name + " cannot hold child activities."));
                    break;
                }
                Activity c = Build(child, typeProvider, errors);
                if (c != null) composite.Activities.Add(c);
            }
            return activity;
        }

        private static Type ResolveType(XName name, TypeProvider typeProvider)
        {
            string ns = name.NamespaceName;
            if (ns == WorkflowNs)
            {
                Assembly own = typeof(XomlLoader).Assembly;
                return own.GetType("System.Workflow.Activities." + name.LocalName, false) ?? own.GetType("System.Workflow.ComponentModel." + name.LocalName, false);
            }
            if (!ns.StartsWith("clr-namespace:", StringComparison.Ordinal)) return null;
            string clrNs = ns.Substring(14), assemblyName = null;
            int semi = clrNs.IndexOf(';');
            if (semi >= 0)
            {
                string rest = clrNs.Substring(semi + 1).Trim();
                clrNs = clrNs.Substring(0, semi);
                if (rest.StartsWith("Assembly=", StringComparison.OrdinalIgnoreCase)) assemblyName = rest.Substring(9);
            }
            string fullName = clrNs + "." + name.LocalName;
            if (assemblyName != null)
            {
                try { return Assembly.Load(assemblyName).GetType(fullName, false); }
                catch (Exception) { return null; }
            }
            return typeProvider != null ? typeProvider.GetType(fullName) : null;
        }
    }
}
