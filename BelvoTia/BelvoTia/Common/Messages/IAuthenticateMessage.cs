/*
 * Contract for messages that carry a user name and password.
 */
namespace BelvoTia.Common.Messages
{
    public interface IAuthenticateMessage
    {
        string UserName { get; }
        string Password { get; }
    }
}
