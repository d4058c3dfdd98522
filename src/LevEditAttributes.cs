/*
 * Declares five marker attributes that carry no data: one may be placed only on classes, and four
 * only on properties.
 */
using System;

[AttributeUsage(AttributeTargets.Class)]
public class LevEditClass : Attribute
{
    public LevEditClass()
    {
    }
}

/// <summary>
/// The compiler rejects this attribute on anything but a property.
/// </summary>
[AttributeUsage(AttributeTargets.Property)]
public class LevEditFloat : Attribute
{
    public LevEditFloat()
    {
    }
}

[AttributeUsage(AttributeTargets.Property)]
public class LevEditInt : Attribute
{
    public LevEditInt()
    {
    }
}

[AttributeUsage(AttributeTargets.Property)]
public class LevEditBool : Attribute
{
    public LevEditBool()
    {
    }
}

/// <summary>
/// Also allowed at most once per property, since AllowMultiple is left false.
/// </summary>
[AttributeUsage(AttributeTargets.Property)]
public class LevEditString : Attribute
{
    public LevEditString()
    {
    }
}
