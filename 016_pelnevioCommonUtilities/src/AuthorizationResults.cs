/*
 * Names the three outcomes of an authorization check on a user.
 */
namespace pelnevio.Common.Utilities
{
    public enum AuthorizationResults
    {
        UserNotFound,
        UserIsAuthorized,
        UserIsNotAuthorized
    }
}
