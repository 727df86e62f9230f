namespace BelvoTia.Common.Data.CashDrawers
{
    public enum CashDrawerStatus
    {
        Open,
        Closed,
        Offline //If any devices that are defined in cash drawer port chain are offline / disconnected
    }

    public interface ICashDrawer
    {
        /// <summary>
        /// Offline means some device in the drawer's port chain is disconnected.
        /// </summary>
        CashDrawerStatus GetDrawerStatus();

        /// <summary>
        /// Returns whether the drawer function was overridden
        /// </summary>
        bool OpenDrawer();
    }
}
