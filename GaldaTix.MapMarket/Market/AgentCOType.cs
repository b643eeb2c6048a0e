/*
 * Enumerates two agent kinds, Contract and Orders, valued 0 and 1.
 */
namespace GaldaTix.MapMarket.Market
{
    public enum AgentCOType
    {
        Contract,
        Orders
    };
}
