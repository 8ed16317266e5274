using System;

namespace GOForms
{
    /// <summary>
    /// One window (or window controller) of type T for the UI thread: Instance() creates it on first
    /// use; RenewManagedUI disposes it, so the next Instance() creates it on the calling thread.
    /// </summary>
    internal static class UIWrapperBase<T> where T : class, IDisposable, new()
    {
        private static T s_instance;
        private static bool s_isInitialized;

        static UIWrapperBase()
        {
            UIWrapperSharedData.Renewing += () =>
            {
                s_instance?.Dispose();
                s_instance = null;
                s_isInitialized = false;
            };
        }

        public static T Instance() => s_instance ?? (s_instance = new T());

        /// <summary>Whether the engine has marked this window initialized.</summary>
        public static bool IsInitialized() => s_isInitialized;

        public static void SetIsInitialized(bool isInitialized) => s_isInitialized = isInitialized;
    }

    /// <summary>The native id of the thread the managed windows belong to.</summary>
    internal static class UIWrapperSharedData
    {
        internal static uint g_uiNativeThreadID;

        /// <summary>Raised by RenewManagedUI for every UIWrapperBase that exists.</summary>
        internal static event Action Renewing;

        internal static void InitManagedUI()
        {
            g_uiNativeThreadID = Module1.GetCurrentThreadId();
        }

        /// <summary>Drops the windows made on the old thread and records the calling thread.</summary>
        internal static void RenewManagedUI()
        {
            Renewing?.Invoke();
            InitManagedUI();
        }
    }
}
