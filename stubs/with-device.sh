#!/bin/bash
# Stand-in for the sound device: starts Debian's jackd2 with its dummy backend (48000 Hz,
# 1024 frames, paced in real time) and 2 loopback channels, each output wired back to its input
# a period later as by a cable; runs the given command against it, and stops jackd again.
# PortAudio reaches it through its JACK host API, where the loopback is the only device.
here="$(cd "$(dirname "$0")" && pwd)"
export JACK_NO_START_SERVER=1
export ALSA_CONFIG_PATH="$here/alsa-silent.conf"
jackd -r -p 64 -L 2 -d dummy -r 48000 -p 1024 -C 0 -P 0 > /tmp/jackd.log 2>&1 &
jack_pid=$!
trap 'kill $jack_pid 2>/dev/null; wait $jack_pid 2>/dev/null' EXIT
jack_wait -w -t 10 > /dev/null || { echo "jackd did not start:"; cat /tmp/jackd.log; exit 1; }
"$@"
