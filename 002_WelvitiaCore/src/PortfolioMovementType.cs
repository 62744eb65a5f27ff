/*
 * Four portfolio movement kinds, implicitly numbered 0 to 3 in declaration order.
 */
namespace Welvitia.Core
{
	public enum PortfolioMovementType
	{
		PortfolioTransfer,
		Payment,
		AdvancePayment,
		AmountChanged
	}
}
