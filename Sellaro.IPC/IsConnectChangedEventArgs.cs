namespace Sellaro.IPC
{
    using System;

    /// <summary>
    /// Provides data about a change of the connection state.
    /// </summary>
    public class IsConnectChangedEventArgs : EventArgs
    {
        private readonly bool _isConnected;

        /// <summary>
        /// Initializes a new instance of the <see cref="IsConnectChangedEventArgs" /> class.
        /// </summary>
        /// <param name="isConnected">
        /// Whether we are connected or not.
        /// </param>
        public IsConnectChangedEventArgs(bool isConnected)
        {
            this._isConnected = isConnected;
        }

        /// <summary>
        /// Gets whether we are connected or not.
        /// </summary>
        public bool IsConnected => this._isConnected;
    }
}
