// Stand-in for the PortAudioSharp binding that Audio.vb was written against: only the types and
// Pa_* members Audio.vb calls, as P/Invoke into Debian's libportaudio2 (libportaudio.so.2), with
// the C layouts of 64-bit Linux (C "unsigned long" is 8 bytes). The PaAsio_* members stand in for
// the Windows-only ASIO extension: they always return an error code.
using System;
using System.Runtime.InteropServices;

namespace PortAudioSharp
{
    public static class PortAudio
    {
        const string Lib = "libportaudio.so.2";

        /// <summary>
        /// Only two of PortAudio's error codes are named. Any other code returned by a Pa_* call
        /// comes through as an unnamed negative value of this enum.
        /// </summary>
        public enum PaError : int
        {
            paNoError = 0,
            paHostApiNotFound = -9979,
        }

        /// <summary>
        /// Only paASIO is named in this stub. The host API type ids that PortAudio reports for
        /// other backends, such as ALSA, still arrive in PaHostApiInfo.type as unnamed numeric
        /// values of this enum.
        /// </summary>
        public enum PaHostApiTypeId : int
        {
            paASIO = 3,
        }

        [Flags]
        public enum PaSampleFormat : ulong
        {
            paFloat32 = 0x1,
        }

        [Flags]
        public enum PaStreamFlags : ulong
        {
            paClipOff = 0x1,
        }

        [Flags]
        public enum PaStreamCallbackFlags : ulong
        {
        }

        public enum PaStreamCallbackResult : int
        {
            paContinue = 0,
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct PaStreamCallbackTimeInfo
        {
            public double inputBufferAdcTime;
            public double currentTime;
            public double outputBufferDacTime;
        }

        // 32 bytes: device 0, channelCount 4, sampleFormat 8, suggestedLatency 16, info 24.
        [StructLayout(LayoutKind.Sequential)]
        public struct PaStreamParameters
        {
            public int device;
            public int channelCount;
            public PaSampleFormat sampleFormat;
            public double suggestedLatency;
            public IntPtr hostApiSpecificStreamInfo;
        }

        // 72 bytes: name 8, hostApi 16, channels 20/24, latencies and rate 32..64.
        [StructLayout(LayoutKind.Sequential)]
        public struct PaDeviceInfo
        {
            public int structVersion;
            [MarshalAs(UnmanagedType.LPStr)] public string name;
            public int hostApi;
            public int maxInputChannels;
            public int maxOutputChannels;
            public double defaultLowInputLatency;
            public double defaultLowOutputLatency;
            public double defaultHighInputLatency;
            public double defaultHighOutputLatency;
            public double defaultSampleRate;
        }

        // 32 bytes: type 4, name 8, deviceCount 16, default devices 20/24.
        [StructLayout(LayoutKind.Sequential)]
        public struct PaHostApiInfo
        {
            public int structVersion;
            public PaHostApiTypeId type;
            [MarshalAs(UnmanagedType.LPStr)] public string name;
            public int deviceCount;
            public int defaultInputDevice;
            public int defaultOutputDevice;
        }

        // frameCount is "unsigned long" in C; it arrives in a register, so the low 32 bits are read.
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate PaStreamCallbackResult PaStreamCallbackDelegate(IntPtr input, IntPtr output, uint frameCount,
            ref PaStreamCallbackTimeInfo timeInfo, PaStreamCallbackFlags statusFlags, IntPtr userData);

        [DllImport(Lib)] public static extern PaError Pa_Initialize();
        [DllImport(Lib)] public static extern PaError Pa_Terminate();
        [DllImport(Lib)] public static extern int Pa_GetHostApiCount();
        [DllImport(Lib)] public static extern int Pa_GetDefaultHostApi();
        [DllImport(Lib)] public static extern int Pa_HostApiTypeIdToHostApiIndex(PaHostApiTypeId type);
        [DllImport(Lib)] public static extern int Pa_HostApiDeviceIndexToDeviceIndex(int hostApi, int hostApiDeviceIndex);
        [DllImport(Lib)] public static extern int Pa_GetDeviceCount();
        [DllImport(Lib)] public static extern int Pa_GetDefaultInputDevice();
        [DllImport(Lib)] public static extern int Pa_GetDefaultOutputDevice();
        [DllImport(Lib)] public static extern PaError Pa_StartStream(IntPtr stream);
        [DllImport(Lib)] public static extern PaError Pa_StopStream(IntPtr stream);
        [DllImport(Lib)] public static extern PaError Pa_CloseStream(IntPtr stream);

        [DllImport(Lib, EntryPoint = "Pa_GetHostApiInfo")] static extern IntPtr GetHostApiInfoPtr(int hostApi);
        [DllImport(Lib, EntryPoint = "Pa_GetDeviceInfo")] static extern IntPtr GetDeviceInfoPtr(int device);

        [DllImport(Lib)]
        public static extern PaError Pa_IsFormatSupported(ref PaStreamParameters inputParameters,
            ref PaStreamParameters outputParameters, double sampleRate);

        [DllImport(Lib)]
        public static extern PaError Pa_OpenStream(out IntPtr stream, ref PaStreamParameters inputParameters,
            ref PaStreamParameters outputParameters, double sampleRate, ulong framesPerBuffer,
            PaStreamFlags streamFlags, PaStreamCallbackDelegate streamCallback, IntPtr userData);

        // Throws for an index PortAudio does not know, as a null pointer dereference would.
        public static PaHostApiInfo Pa_GetHostApiInfo(int hostApi)
        {
            IntPtr p = GetHostApiInfoPtr(hostApi);
            if (p == IntPtr.Zero) throw new ArgumentOutOfRangeException(nameof(hostApi));
            return Marshal.PtrToStructure<PaHostApiInfo>(p);
        }

        public static PaDeviceInfo Pa_GetDeviceInfo(int device)
        {
            IntPtr p = GetDeviceInfoPtr(device);
            // Like Pa_GetHostApiInfo, an unknown device index throws ArgumentOutOfRangeException
            // here. The C function instead returns a null pointer for a device that is out of
            // range.
            if (p == IntPtr.Zero) throw new ArgumentOutOfRangeException(nameof(device));
            return Marshal.PtrToStructure<PaDeviceInfo>(p);
        }

        public static PaError PaAsio_GetInputChannelName(int device, int channelIndex, out IntPtr channelName)
        {
            channelName = IntPtr.Zero;
            return PaError.paHostApiNotFound;
        }

        public static PaError PaAsio_GetOutputChannelName(int device, int channelIndex, out IntPtr channelName)
        {
            channelName = IntPtr.Zero;
            return PaError.paHostApiNotFound;
        }

        public static PaError PaAsio_ShowControlPanel(int device, IntPtr systemSpecific)
        {
            return PaError.paHostApiNotFound;
        }
    }
}
