/*
 * Two attributes each carry one string, fixed when the attribute is constructed, for reflection to
 * read from the code they mark.
 */
using System;

namespace Welvitia.Core
{
    #region ReferenceNameAttribute
    /// <summary>
    /// With no AttributeUsage declared, it may mark any target, but only once per element.
    /// </summary>
    public class ReferenceNameAttribute : Attribute { public string Name { get; private set; } public ReferenceNameAttribute(string name) { Name = name; } }
    #endregion

    #region ReferenceValueAttribute
    public class ReferenceValueAttribute : Attribute { public string Value { get; private set; } public ReferenceValueAttribute(string value) { Value = value; } }
    #endregion
}
