/*
 * Creates or opens the hub's named kernel objects, prefixing each name with Global\ and the hub
 * identifier so that processes in different sessions share them. Event handles are create-or-open
 * auto-reset events; shared memory is created by the server and only opened by clients. Both grant
 * the Everyone group access.
 */
namespace Sellaro.IPC
{
    using log4net;
    using System.IO;
    using System.IO.MemoryMappedFiles;
    using System.Security.AccessControl;
    using System.Security.Principal;
    using System.Threading;

    internal class IpcSharedResourceFactory : IIpcWaitHandleFactory
    {
        private readonly long _bufferSize;
        private readonly bool _isServer;
        private readonly string _hubIdentifier;
        private readonly ILog _log;

        public IpcSharedResourceFactory(string hubIdentifier, long bufferSize, bool isServer, ILog log)
        {
            this._hubIdentifier = hubIdentifier;
            this._bufferSize = bufferSize;
            this._isServer = isServer;
            this._log = log;
        }

        private EventWaitHandleSecurity EventWaitHandleSecurity
        {
            get
            {
                var securitySettings = new EventWaitHandleSecurity();
                // Builds a new security object on each access, granting Everyone full control of
                // the event.
                securitySettings.AddAccessRule(new EventWaitHandleAccessRule(EveryoneSid(), EventWaitHandleRights.FullControl, AccessControlType.Allow));
                return securitySettings;
            }
        }

        private MemoryMappedFileSecurity MemoryMappedFileSecurity
        {
            get
            {
                var securitySettings = new MemoryMappedFileSecurity();
                securitySettings.AddAccessRule(new AccessRule<MemoryMappedFileRights>(EveryoneSid(), MemoryMappedFileRights.ReadWrite, AccessControlType.Allow));
                return securitySettings;
            }
        }

        public EventWaitHandle GetEventWaitHandle(string name, bool isSet = false)
        {
            // For example hub identifier hub1 and name sent become Global\hub1sent, with no
            // separator between the parts.
            name = @"Global\" + this._hubIdentifier + name;

            // Auto-reset means each Set releases one waiter and resets, which lets the engine use
            // messageslock as a lock; the initial state applies only when the event is newly
            // created.
            var waitHandle = new EventWaitHandle(isSet, EventResetMode.AutoReset, name, out var createdNew, EventWaitHandleSecurity);

            this._log.Debug("GetEventWaitHandle: " + name + "; is new = " + createdNew);

            return waitHandle;
        }

        /// <summary>
        /// Gets resources that are system-wide (not just this app), so they work across opdesks
        /// </summary>
        public MemoryMappedFile GetSharedMemory(string name)
        {
            var globalName = @"Global\" + this._hubIdentifier + name;

            const MemoryMappedFileAccess memoryMappedFileAccess = MemoryMappedFileAccess.ReadWrite;
            // DelayAllocatePages reserves the buffer size without committing memory until pages
            // are touched.
            const MemoryMappedFileOptions memoryMappedFileOptions = MemoryMappedFileOptions.DelayAllocatePages;
            const HandleInheritability handleInheritability = HandleInheritability.Inheritable;

            if (this._isServer)
                return MemoryMappedFile.CreateOrOpen(globalName,
                    this._bufferSize,
                    memoryMappedFileAccess,
                    memoryMappedFileOptions,
                    MemoryMappedFileSecurity,
                    handleInheritability);

            // Clients open by name only; if the server has not created the region this throws
            // FileNotFoundException.
            return MemoryMappedFile.OpenExisting(globalName);
        }

        private SecurityIdentifier EveryoneSid() =>
            new SecurityIdentifier(WellKnownSidType.WorldSid, null);
    }
}
