/*
 * P/Invoke calls to SDL2 for starting the video subsystem, choosing which events are handled,
 * holding off the screen saver, shutting down, and native mutexes; a mutex from SDL_CreateMutex is
 * freed with SDL_DestroyMutex.
 */
using System;
using System.Runtime.InteropServices;

namespace Zenvitor.Media.FFMpeg
{
    /// <summary>
    /// SDL2 (libSDL2-2.0.so.0 through the dllmap).
    /// </summary>
    public static class SDL
    {
        private const string DllName = "SDL2";

        public const uint SDL_INIT_VIDEO = 0x00000020;

        /// <summary>
        /// Only the event types that are switched are declared; the uint base matches SDL's Uint32
        /// event type argument.
        /// </summary>
        public enum SDL_EventType : uint
        {
            SDL_SYSWMEVENT = 0x201,
            SDL_USEREVENT = 0x8000
        }

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int SDL_Init(uint flags);

        /// <summary>
        /// state is SDL_ENABLE, SDL_IGNORE or SDL_QUERY, and the call returns the state the event
        /// had before.
        /// </summary>
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern byte SDL_EventState(SDL_EventType type, int state);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void SDL_DisableScreenSaver();

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void SDL_Quit();

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr SDL_CreateMutex();

        /// <summary>
        /// SDL returns 0 on success and a negative value on error.
        /// </summary>
        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int SDL_LockMutex(IntPtr mutex);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern int SDL_UnlockMutex(IntPtr mutex);

        [DllImport(DllName, CallingConvention = CallingConvention.Cdecl)]
        public static extern void SDL_DestroyMutex(IntPtr mutex);
    }
}
