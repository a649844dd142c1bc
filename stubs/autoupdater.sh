#!/bin/sh
# Stand-in for the separate taltaTro AutoUpdater program, which this library registers and
# starts but does not contain. It updates nothing: when started, it appends one line saying
# it was started, with its arguments, to the file named by its first argument.
echo "autoupdater started: $*" >> "$1"
