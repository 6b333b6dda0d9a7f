#!/bin/sh
# Stand-in for the host's module executables (Ledger.exe, Office.exe, apptbook.exe, ...), installed under each name in
# the host's exe folder: records how it was started, "name arguments", in launched.txt beside it.
echo "${0##*/} $*" >> "${0%/*}/launched.txt"
