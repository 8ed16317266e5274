using Go9Resources;
using GOForms.GOWidgets;

namespace GOForms
{
    /// <summary>
    /// The status window: the status bar IconProvider draws from the skin and status order of the
    /// engine's configs, drawn again whenever the kernel reloads them.
    /// </summary>
    internal class IMEStatusForm : PopupForm
    {
        internal GOImeClientClrWrapperImpl ImeClient;

        public IMEStatusForm()
        {
            ClientSize = new System.Drawing.Size(378, 40);
            DrawStatusBar();
            UiLayer.Instance.KernelReloaded += DrawStatusBar;
            Disposed += (sender, e) => UiLayer.Instance.KernelReloaded -= DrawStatusBar;
        }

        private void DrawStatusBar()
        {
            BackgroundImage = IconProvider.GetIMEStatusBarImage(
                IconProvider.GetStatusItemList(GoingUIServices.GoingKernelRootStorage.StatusOrder),
                GoingUIServices.GoingKernelRootStorage.Skin);
        }

        public void SetGOImeClientClrWrapper(GOImeClientClrWrapperImpl imeClient)
        {
            ImeClient = imeClient;
        }
    }

    /// <summary>Carries the engine's server services to the status window.</summary>
    internal unsafe class GOImeClientClrWrapperImpl
    {
        internal readonly IGoingServerServices* ServerServices;

        public GOImeClientClrWrapperImpl(IGoingServerServices* serverServices)
        {
            ServerServices = serverServices;
        }
    }
}
