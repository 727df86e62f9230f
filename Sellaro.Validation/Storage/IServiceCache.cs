using System;

namespace Sellaro.Validation.Storage
{
    /// <summary>
    /// Returns a cached instance, or obtains one from the given factory.
    /// </summary>
    public interface IServiceCache
    {
        T Get<T>(Func<T> get) where T: class;
    }
}
