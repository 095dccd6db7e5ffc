//---------------------------------------------------------
// Boxed types

// (C# refuses this attribute, CS1608) [System.Runtime.CompilerServices.RequiredAttribute(typeof(__boxed_System_Double))]
internal class __boxed_System_Double { public System.Double value; }

/// <summary>
/// Each class wraps a single value type in a reference object, so the value can be shared and
/// changed through a reference.
/// </summary>
// (C# refuses this attribute, CS1608) [System.Runtime.CompilerServices.RequiredAttribute(typeof(__boxed_System_Single))]
internal class __boxed_System_Single { public System.Single value; }

// (C# refuses this attribute, CS1608) [System.Runtime.CompilerServices.RequiredAttribute(typeof(__boxed_System_DateTime))]
internal class __boxed_System_DateTime { public System.DateTime value; }

// (C# refuses this attribute, CS1608) [System.Runtime.CompilerServices.RequiredAttribute(typeof(__boxed_System_Int32))]
internal class __boxed_System_Int32 { public System.Int32 value; }
