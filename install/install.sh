#!/usr/bin/env bash
# The install step: puts the settings and the voice clips where the programs read them, as the
# phone's installer did. What is already there is left as it is.
# The settings go to Mono's registry, HKCU\Software\TalkingClock of the user in $HOME.
# The recordings can't be had: each clip is a blank (silent) placeholder WAV.
set -e
here=$(cd "$(dirname "$0")" && pwd)

key="$HOME/.mono/registry/CurrentUser/software/talkingclock"
if [ ! -e "$key/values.xml" ]; then
    mkdir -p "$key"
    cp "$here/values.xml" "$key/values.xml"
fi

voice="/Storage Card/Program Files/TalkingClock/Sounds/Default"
mkdir -p "$voice"
for clip in thetime AM PM $(seq 0 59); do
    if [ ! -e "$voice/$clip.wav" ]; then
        # RIFF header of an 8 kHz, 8-bit mono PCM file with no samples.
        printf 'RIFF\044\0\0\0WAVEfmt \020\0\0\0\001\0\001\0\100\037\0\0\100\037\0\0\001\0\010\0data\0\0\0\0' \
            > "$voice/$clip.wav"
    fi
done
