#!/bin/sh
# Installs the stand-in for the macOS frameworks (macos.c, not Apple's code): the Debian packages it
# builds against, the library, and a link at each path that src/dortaTor/CG.vb and OSXHelpers.vb name.
# /usr/lib/libSystem.dylib points at glibc's libc.so.6, which has dlopen and dlsym. Run as root.
set -e
cd "$(dirname "$0")"
if ! dpkg -s gcc libx11-dev libturbojpeg0-dev libpng-dev >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y gcc libx11-dev libturbojpeg0-dev libpng-dev
fi
lib=/usr/local/lib/libmacos-standin.so
gcc -shared -fPIC -O2 -Wall -o "$lib" macos.c -lX11 -lturbojpeg -lpng -lpthread
f=/System/Library/Frameworks
for p in CoreFoundation.framework/CoreFoundation \
         ApplicationServices.framework/Versions/A/Frameworks/CoreGraphics.framework/CoreGraphics \
         ApplicationServices.framework/Frameworks/ImageIO.framework/ImageIO \
         IOKit.framework/IOKit IOSurface.framework/IOSurface; do
    mkdir -p "$(dirname "$f/$p")"
    ln -sf "$lib" "$f/$p"
done
ln -sf "$(gcc -print-file-name=libc.so.6)" /usr/lib/libSystem.dylib
