#!/bin/sh
# Stand-in for cmd.exe, the Windows command interpreter: runs the managed stand-in under mono.
exec mono "$(dirname "$0")/managed/cmd.exe" "$@"
