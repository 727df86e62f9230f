/*
 * HTTP header names used by the app's version 2 API for the version, the blob id and the polling
 * values.
 */
namespace BelvoTia.Common
{
    public static class AppV2ApiHeader
    {
        public const string Version = "X-BelvoTia-Version";
        public const string AppBlobId = "X-BelvoTia-Id";
        public const string PollInterval = "X-BelvoTia-PollInterval";
        public const string PollCount = "X-BelvoTia-PollCount";
    }
}
