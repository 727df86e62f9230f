using System;

namespace BelvoTia.Common
{
    /// <summary>
    /// Settings that the user can set via AppConfig.aspx (AppConfig.UserSettings); the files name
    /// none of them.
    /// </summary>
    [Serializable]
    public class AppUserSettings
    {
    }
}
