/*
 * Marker attribute with no members, applicable to properties only.
 */
using System;

namespace Low
{

    [AttributeUsageAttribute(AttributeTargets.Property)]
    public class LevEditGameObjLink : System.Attribute
    {
    }
}
