/*
 * Assembly-level attribute, usable many times, whose constructor discards its name argument.
 */
using System;


namespace vc.cppcli.attributes.l
{
	[AttributeUsage(AttributeTargets.Assembly, AllowMultiple=true)]
	internal class CppInlineNamespaceAttribute : Attribute
	{
		public CppInlineNamespaceAttribute(string name)
		{
		}
	}
}
