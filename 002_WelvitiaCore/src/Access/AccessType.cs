/*
 * Defines three access categories, each labelled by a localized description key looked up in
 * Resources.
 */
using Welvitia.Core.Properties;

namespace Welvitia.Core.Access
{
	public enum AccessType
	{
		[LocalizedDescription("AccessType_All", typeof(Resources))]
		All = 0,

		[LocalizedDescription("AccessType_Welvitia", typeof(Resources))]
		Welvitia = 1,

		[LocalizedDescription("AccessType_External", typeof(Resources))]
		External = 2
	}
}
