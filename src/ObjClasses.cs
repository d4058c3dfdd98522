/*
 * Enumerates object kinds, numbering GameObj 0 and Hero 1.
 */
using System;

public class ObjClasses
{
    public enum Enum : int
    {
        GameObj = 0,
        Hero
    }
}
