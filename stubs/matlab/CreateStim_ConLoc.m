function [stimVec, stimVec2] = CreateStim_ConLoc(stimPar, CF_T, ILD_T, ITD_T, Level_T, Dur_T, Type_T, ...
    CF_P, ILD_P, ITD_P, Level_P, Dur_P, Type_P, ramp, P_mode, Gap_T_P, Rep_number, Rep_Gap, Transposed)
% Stand-in for the experiment's stimulus function (localization of a target after or before a
% precursor): returns the left (stimVec) and right (stimVec2) ear signals, column vectors in -1..1
% at stimPar.SamplingRate. Frequencies in Hz, ILD in dB (positive: right ear louder), ITD in us
% (positive: right ear leads), levels in dB FS (RMS), durations, ramp and gaps in ms.
% Type_T: 0 tone, 1 noise; Type_P: 0 correlated, 1 uncorrelated noise; ILD_P = -1000: no precursor.
% P_mode: 0 precursor before the target, 1 after it; Rep_number bursts of precursor (0 means 1),
% Rep_Gap ms apart; Transposed: 1 = transposed signals (rectified 125-Hz envelope times the CF).
  fs = stimPar.SamplingRate;
  smp = @(ms) max(0, round(ms / 1000 * fs));
  targetKinds = {'tone', 'noise'};
  precursorKinds = {'noise', 'uncorrelated'};
  [L, R] = Burst(fs, CF_T, smp(Dur_T), targetKinds{(Type_T ~= 0) + 1}, Transposed, ramp, Level_T, ILD_T, ITD_T);
  bursts = {{L, R}};
  onsets = 0;
  if ILD_P ~= -1000
    nRep = max(1, round(Rep_number));
    nP = smp(Dur_P);
    if P_mode == 0
      pOn = (0:nRep-1) * (nP + smp(Rep_Gap));
      onsets = pOn(end) + nP + smp(Gap_T_P);
    else
      pOn = smp(Dur_T) + smp(Gap_T_P) + (0:nRep-1) * (nP + smp(Rep_Gap));
    end
    for r = 1:nRep
      [L, R] = Burst(fs, CF_P, nP, precursorKinds{(Type_P ~= 0) + 1}, Transposed, ramp, Level_P, ILD_P, ITD_P);
      bursts{end+1} = {L, R};
      onsets(end+1) = pOn(r);
    end
  end
  len = 0;
  for k = 1:numel(bursts)
    len = max(len, onsets(k) + numel(bursts{k}{1}));
  end
  stimVec = zeros(len, 1);
  stimVec2 = zeros(len, 1);
  for k = 1:numel(bursts)
    idx = onsets(k) + (1:numel(bursts{k}{1}))';
    stimVec(idx) = stimVec(idx) + bursts{k}{1};
    stimVec2(idx) = stimVec2(idx) + bursts{k}{2};
  end
  stimVec = min(max(stimVec, -1), 1);
  stimVec2 = min(max(stimVec2, -1), 1);
end

function [L, R] = Burst(fs, CF, n, kind, transposed, ramp, level, ild, itd)
% One ramped burst of n samples at level dB FS (RMS) with the ILD split over both ears and the
% ITD as a (fractional) delay of the lagging ear; both ears padded to the same length.
  w = Ramp(n, round(ramp / 1000 * fs));
  L = Carrier(fs, CF, n, kind, transposed) .* w;
  if strcmp(kind, 'uncorrelated')
    R = Carrier(fs, CF, n, kind, transposed) .* w;
  else
    R = L;
  end
  L = Scale(L, level - ild / 2);
  R = Scale(R, level + ild / 2);
  d = itd * 1e-6 * fs;
  pad = zeros(ceil(abs(d)) + 2 * (d ~= 0), 1);
  L = [L; pad];
  R = [R; pad];
  if d > 0
    L = Delay(L, d);
  elseif d < 0
    R = Delay(R, -d);
  end
end

function s = Carrier(fs, CF, n, kind, transposed)
  t = (0:n-1)' / fs;
  if transposed
    if strcmp(kind, 'tone')
      env = sin(2 * pi * 125 * t);
    else
      env = BandNoise(fs, 0, 125, n);
    end
    s = max(env, 0) .* sin(2 * pi * CF * t);
  elseif strcmp(kind, 'tone')
    s = sin(2 * pi * CF * t);
  else
    s = BandNoise(fs, CF / sqrt(2), CF * sqrt(2), n);   % one octave around CF
  end
end

function s = BandNoise(fs, f1, f2, n)
% Gaussian noise with the bins from f1 to f2 Hz (DC excluded), made in the frequency domain.
  if n == 0
    s = zeros(0, 1);
    return;
  end
  f = (0:n-1)' * fs / n;
  idx = find(f >= f1 & f <= min(f2, fs / 2) & f > 0);
  if isempty(idx)   % band narrower than a bin: the bin nearest its centre
    [~, idx] = min(abs(f(2:floor(n/2)+1) - (f1 + f2) / 2));
    idx = idx + 1;
  end
  X = zeros(n, 1);
  X(idx) = randn(numel(idx), 1) + 1i * randn(numel(idx), 1);
  s = real(ifft(X));
end

function w = Ramp(n, nr)
% Raised-cosine on and off ramps of nr samples, at most half the burst each.
  w = ones(n, 1);
  nr = min(nr, floor(n / 2));
  if nr > 0
    r = 0.5 * (1 - cos(pi * (0:nr-1)' / nr));
    w(1:nr) = r;
    w(end-nr+1:end) = flipud(r);
  end
end

function x = Scale(x, level)
  r = sqrt(mean(x .^ 2));
  if r > 0
    x = x / r * 10 ^ (level / 20);
  end
end

function y = Delay(x, d)
% Delays x by d samples (fractional too) through a linear phase in the frequency domain.
  n = numel(x);
  k = [0:ceil(n/2)-1, -floor(n/2):-1]';
  y = real(ifft(fft(x) .* exp(-2i * pi * k * d / n)));
end
