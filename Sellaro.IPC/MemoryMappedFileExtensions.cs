/*
 * Serializes messages into and out of a shared memory region with BinaryFormatter, always from
 * offset zero. Reads pass through a binder that accepts IpcMessage types and then the field types
 * of each accepted type, so nested data types become allowed as the stream names them.
 */
namespace Sellaro.IPC
{
    using Sellaro.IPC.Messages;
    using System;
    using System.Collections.Generic;
    using System.IO.MemoryMappedFiles;
    using System.Linq;
    using System.Reflection;
    using System.Runtime.Serialization;
    using System.Runtime.Serialization.Formatters.Binary;

    internal static class MemoryMappedFileExtensions
    {
        public static object Read(this MemoryMappedFile sharedMemory, long bufferSize)
        {
            using (var sharedMemoryLoadedStream = sharedMemory.CreateViewStream(0, bufferSize))
            {
                sharedMemoryLoadedStream.Position = 0;
                return new BinaryFormatter { Binder = new IpcMessageBinder() }.Deserialize(sharedMemoryLoadedStream);
            }
        }

        public static void Write(this MemoryMappedFile sharedMemory, object obj)
        {
            using (var memoryMappedViewStream = sharedMemory.CreateViewStream())
            {
                memoryMappedViewStream.Position = 0;
                // Overwrites the region from the start, which is why Send must hold the shared
                // lock.
                new BinaryFormatter().Serialize(memoryMappedViewStream, obj);
            }
        }

        /// <summary>
        /// Lets through only message types and the declared field types of the types already let through
        /// </summary>
        private sealed class IpcMessageBinder : SerializationBinder
        {
            /// <summary>
            /// Each Read builds a new binder, so this set grows only within one deserialization.
            /// </summary>
            private readonly HashSet<Type> _memberTypes = new HashSet<Type>();

            public override Type BindToType(string assemblyName, string typeName)
            {
                var type = Type.GetType(typeName + ", " + assemblyName);
                // A type passes if it derives from IpcMessage or was a field type of a type bound
                // earlier in the same stream; anything else throws and Read fails.
                if (type == null || !typeof(IpcMessage).IsAssignableFrom(type) && !this._memberTypes.Contains(type))
                    throw new SerializationException("Not an IPC message or member type: " + typeName);

                // GetElementType walks arrays down to their element type; a string[] field adds
                // string[] and then string.
                foreach (var field in FormatterServices.GetSerializableMembers(type).Cast<FieldInfo>())
                    for (var memberType = field.FieldType; memberType != null; memberType = memberType.GetElementType())
                        this._memberTypes.Add(memberType);

                return type;
            }
        }
    }
}
