/*
 * Holds scratch JointSpaceInfo objects for one thread, so joint update code can reuse them instead
 * of allocating new ones on each call. Each field is a single working object for one kind of
 * update. recursivePosUpdate_nInfo_array is a fixed stack of 70 objects for nested position
 * updates. A caller starts a pass with RecursiveInfoIndex, takes stack slots through
 * AllocateRecursivePosUpdateInfoArray, and ends with FinishedRecursion. threadIndex and
 * checkThreadIndex record which thread owns the object and which one last used it.
 */
using System;

public class JointStatics
{
    public JointStatics(int newThreadIndex)
    {
        ThreadIndex = newThreadIndex;

        // Each scratch object is created without a joint and gets its values later, for example
        // through Set.
        addAnimData_addInfo = new JointSpaceInfo( (Joint)null );
        addAnimData_prevInfo = new JointSpaceInfo( (Joint)null );
        addAnimData_layeredAddInfo = new JointSpaceInfo( (Joint)null );

        updateInfoFromAnimRefPose_baseInfo = new JointSpaceInfo( (Joint)null );

        posUpdateRefPose_nInfo = new JointSpaceInfo( (Joint)null );

        updateInfoFromAnim_baseInfo = new JointSpaceInfo( (Joint)null );

        posUpdateAnim_nInfo = new JointSpaceInfo( (Joint)null );

        reprocessJoint_jInfo = new JointSpaceInfo( (Joint)null );

        reprocessJointSmall_jInfo = new JointSpaceInfo( (Joint)null );

        updateTreeRefPose_jInfo = new JointSpaceInfo( (Joint)null );

        refreshSkel_jInfo = new JointSpaceInfo( (Joint)null );

        updateTree_jInfo = new JointSpaceInfo( (Joint)null );

        updateTreeEditor_jInfo = new JointSpaceInfo( (Joint)null );

        // All slots are made up front, so allocating one during recursion only copies values into
        // an existing object.
        recursivePosUpdate_nInfo_array = new JointSpaceInfo[recursiveInfoMax];
        for ( int i = 0; i < recursivePosUpdate_nInfo_array.Length; i++ )
        {
            recursivePosUpdate_nInfo_array[i] = new JointSpaceInfo( (Joint)null );
        }
    }

    public static String JointStaticThreadString = "JointStatic data is being used while in use by another thread.";
    private int recursiveInfoIndex = 0;
    /// <summary>
    /// Size of the recursion stack. A pass can take at most this many slots before the next
    /// RecursiveInfoIndex call, or the array index goes out of range.
    /// </summary>
    public static int recursiveInfoMax = 70;
    private bool finishedRecursion = true;
    public int threadIndex = 0;
    public int checkThreadIndex = 0;

    public JointSpaceInfo[] recursivePosUpdate_nInfo_array = null;

    public JointSpaceInfo addAnimData_addInfo = null;
    public JointSpaceInfo addAnimData_prevInfo = null;
    public JointSpaceInfo addAnimData_layeredAddInfo = null;

    public JointSpaceInfo updateInfoFromAnimRefPose_baseInfo = null;

    public JointSpaceInfo posUpdateRefPose_nInfo = null;

    public JointSpaceInfo updateInfoFromAnim_baseInfo = null;

    public JointSpaceInfo posUpdateAnim_nInfo = null;

    public JointSpaceInfo reprocessJoint_jInfo = null;

    public JointSpaceInfo reprocessJointSmall_jInfo = null;

    public JointSpaceInfo updateTreeRefPose_jInfo = null;
    
    public JointSpaceInfo refreshSkel_jInfo = null;

    public JointSpaceInfo updateTree_jInfo = null;

    public JointSpaceInfo updateTreeEditor_jInfo = null;

    /// <summary>
    /// Starts a pass: asserts no pass is already open, marks one as open, records the calling
    /// thread, and sets the next slot index, which is usually 0.
    /// </summary>
    public void RecursiveInfoIndex(int newInfoIndex, int newCheckThread)
    {
        LowObj.ASSERT_LOW(finishedRecursion == true, JointStaticThreadString);

        if (finishedRecursion == false)
        {
            finishedRecursion = false;
        }
        finishedRecursion = false;

        if (threadIndex != checkThreadIndex || threadIndex != newCheckThread || checkThreadIndex != newCheckThread)
        {
            checkThreadIndex = newCheckThread;
        }
        checkThreadIndex = newCheckThread;

        this.recursiveInfoIndex = newInfoIndex;
    }

    /// <summary>
    /// Closes the pass, so the next RecursiveInfoIndex call does not trip the assert.
    /// </summary>
    public void FinishedRecursion(int newCheckThread)
    {
        finishedRecursion = true;
        if (threadIndex != checkThreadIndex || threadIndex != newCheckThread || checkThreadIndex != newCheckThread)
        {
            checkThreadIndex = newCheckThread;
        }
    }

    /// <summary>
    /// Setting the owner thread also resets the last-checked thread to the same value.
    /// </summary>
    public int ThreadIndex
    {
        get
        {
            return threadIndex;
        }
        set
        {
            threadIndex = value;
            checkThreadIndex = value;
        }
    }

    /// <summary>
    /// Copies jInfo into the next free stack slot and returns that slot. The index counts slots in
    /// use, so starting from 0 the first call fills slot 0 and leaves the index at 1. The returned
    /// object is overwritten when that slot is reached again after a reset.
    /// </summary>
    public JointSpaceInfo AllocateRecursivePosUpdateInfoArray( JointSpaceInfo jInfo, int newCheckThreadIndex )
    {
        recursiveInfoIndex++;  // always one index above the currently needed...

        int save = recursiveInfoIndex;
        int save_newCheckThreadIndex = newCheckThreadIndex;

        recursivePosUpdate_nInfo_array[recursiveInfoIndex-1].Set( jInfo );

        if ( checkThreadIndex != threadIndex || newCheckThreadIndex != threadIndex || checkThreadIndex != newCheckThreadIndex || newCheckThreadIndex != save_newCheckThreadIndex || save != recursiveInfoIndex)
        {
            save = recursiveInfoIndex;
        }

        return recursivePosUpdate_nInfo_array[recursiveInfoIndex-1];
    }
}
