namespace Sellaro.IPC
{
    using System.IO.MemoryMappedFiles;
    using System.Runtime.Serialization.Formatters.Binary;

    internal static class MemoryMappedFileExtensions
    {
        public static object Read(this MemoryMappedFile sharedMemory, long bufferSize)
        {
            using (var sharedMemoryLoadedStream = sharedMemory.CreateViewStream(0, bufferSize))
            {
                sharedMemoryLoadedStream.Position = 0;
                return new BinaryFormatter().Deserialize(sharedMemoryLoadedStream);
            }
        }

        public static void Write(this MemoryMappedFile sharedMemory, object obj)
        {
            using (var memoryMappedViewStream = sharedMemory.CreateViewStream())
            {
                memoryMappedViewStream.Position = 0;
                new BinaryFormatter().Serialize(memoryMappedViewStream, obj);
            }
        }
    }
}
