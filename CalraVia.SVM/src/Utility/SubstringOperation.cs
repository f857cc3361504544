/*
 * Names two substring directions, and since neither member is zero, default(SubstringOperation)
 * matches no named member.
 */
namespace CalraVia.SVM.Utility
{
    internal enum SubstringOperation
    {
        FromStartToEnd = 1,
        FromEndToStart = 2,
    }
}
