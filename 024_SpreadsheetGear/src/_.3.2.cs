/*
 * 瀁 wraps an owner 䓛 and reaches a 泬 through a chain of calls: 谵() gives the owner, 贼() its 愳(),
 * 蹃() that value's 骗(), and 轊() the resulting 鲥(). Every state, layout and render method walks
 * this chain again on each call, so it always acts on whatever the owner currently returns.
 */
using System;
using System.Threading.Tasks;

using Type = System.Type;

internal class 瀁
{
    #region Fields
    private 䓛 owner;
    #endregion


    #region State
    internal 瀁(䓛 A_0) { owner = A_0; }

    internal bool 鉟()
    {
        return 轊().镴();
    }
    internal bool 酘()
    {
        return 轊().蹃();
    }
    internal bool 遑()
    {
        return 轊().轊();
    }
    internal void 訧(bool A_0)
    {
        轊().訧(A_0);
    }
    #endregion

    #region Helpers
    internal 泬 轊()
    {
        return 蹃().鲥();
    }
    internal 琝 蹃()
    {
        return 贼().骗();
    }
    internal 瘫 贼()
    {
        return 谵().愳();
    }
    internal 䓛 谵()
    {
        return owner;
    }
    internal void 謮()
    {
        轊().謮();
    }

    /// <summary>
    /// The 泬 task is passed through 蝾.谵 together with A_0.
    /// </summary>
    internal Task 訧(虷 A_0, object A_1, DataSource A_2, bool A_3, bool A_4)
    {
        return 蝾.谵(A_0, 轊().訧(A_0, A_1, A_2, A_3, A_4));
    }

    /// <summary>
    /// Has no body and does nothing.
    /// </summary>
    internal void 訧()
    {
    }

    internal void 訧(double A_0, int A_1, int A_2, bool A_3, bool A_4, bool A_5)
    {
        轊().홵(A_0, A_1, A_2, A_3, A_4, A_5);
    }

    internal Task<bool> 訧(虷 A_0, bool A_1, Direction A_2, bool A_3, int A_4)
    {
        // Always passes true as the last argument, so the full render path with its pre-pass runs.
        return 蝾.謮(A_0, 轊().RenderAsync(A_0,    A_1,    A_2,    A_3,    A_4,    true));
    }
    #endregion
}
