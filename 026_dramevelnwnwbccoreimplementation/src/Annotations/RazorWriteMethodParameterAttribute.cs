/*
 * Marker attribute with no members that can only be placed on method parameters.
 */
using System;

namespace dramevel.nw.nwbc.core.implementation.Annotations;

[AttributeUsage(AttributeTargets.Parameter)]
public sealed class RazorWriteMethodParameterAttribute : Attribute
{
}
